' Lists the entities (promoters, project companies or collaborators, chosen by
' ApLineas.OtrosParametros) linked to idColegiado and serves them to the ApLineas host through
' IApLineas. The host must call EstableceApLin and ObtieneContexto first, because loading reads
' both ApLineas and bd. EstableceDataContext then starts ObtieneRegistrosAsync, which runs
' ObtieneRegistros and binds the result to gc. Nuevo and EnlaceEntidad open a ucEntidad in the
' parent window, either blank or for the selected row.
Imports System.Data.Objects
Imports System.ComponentModel
Imports System.Reflection.Emit
Imports System.Windows.Interop
Imports DevExpress.Xpf.Core
Imports DevExpress.Data.Filtering
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Threading
Imports bdCOASVD
Imports bdCOASVD.DAL
Imports tsWPF
Imports tsl5.UtilsPDF
Imports tsl5.Datos
Imports tsl5.Certificados
Imports SolderelCrypt
Imports PKICOAS
Imports tsl5
Partial Public Class ucEntidades
    Implements IApLineas

    ''' <summary>
    ''' Set by ObtieneContexto and replaced with a fresh connection on each failed background
    ''' attempt in ObtieneRegistros.
    ''' </summary>
    Private bd As COASVDEntities

    Public ReadOnly Property Titulo As String Implements IApLineas.Titulo
        Get
            ' The comparison ignores case, and any unmatched value falls to "Colaboradores", the
            ' same default ObtieneRegistros uses.
            Select Case ApLineas.OtrosParametros.ToLower
                Case "promotores" : Return "Promotores"
                Case "sociedades" : Return "Sociedades Proyectistas"
                Case Else
                    Return "Colaboradores"
            End Select

        End Get
    End Property

    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional ByVal BackGround As Boolean = False) Implements IApLineas.EstableceDataContext
        Try
            ' The DataContext argument is unused, and loading errors are caught inside
            ' ObtieneRegistrosAsync itself.
            ObtieneRegistrosAsync(BackGround)
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Async Sub ObtieneRegistrosAsync(ByVal Background As Boolean)
        Try
            Dim lEnt As New List(Of Entidades)
            ' The background path disables the container and queries on the thread pool. The
            ' foreground path queries on the UI thread behind a splash screen.
            If Background Then
                ApLineas.ContenedorL.IsEnabled = False
                ' The lambda writes the captured lEnt. After the Await, execution resumes on the
                ' UI thread, so the bindings below are set there.
                Await Task.Run(Sub() lEnt = ObtieneRegistros(Background))
            Else
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
                DXSplashScreen.SetState("Obteniendo registros...")
                lEnt = ObtieneRegistros(Background)
            End If
            ' The DataContext and the grid share the same list instance.
            Me.DataContext = lEnt
            gc.ItemsSource = lEnt
        Catch ex As Exception
            ' Shown here: an Async Sub hands no exception back to its caller.
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on both paths, so the container is re-enabled and the splash closed even when
            ' loading fails.
            ApLineas.ContenedorL.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    Private Function ObtieneRegistros(ByVal Background As Boolean) As List(Of Entidades)
        Dim lEnt As IOrderedEnumerable(Of Entidades)
        Dim lEnt1 As List(Of Entidades)
        Dim lEnt2 As List(Of Entidades)
        Dim lEnt3 As IEnumerable(Of Entidades)
        ' Counts failed background attempts for the retry limit below.
        Dim NumErr As Integer = 0
' Target of the retry GoTo. Each retry reruns the whole query.
Ini:
        Try
            Select Case ApLineas.OtrosParametros.ToLower()
                Case "promotores"
                    ' Takes one property per idEntidad from the colegiado's documents and maps it
                    ' to its entity.
                    lEnt1 = (From x In bd.ArqInter Where x.idColegiado = idColegiado Select x.Documentos).SelectMany(Function(x1) x1.Propiedades).GroupBy(Function(x1) x1.idEntidad).Select(Function(x1) x1.FirstOrDefault).Select(Function(x2) x2.Entidades).ToList

                    ' Adds entities this colegiado registered that carry the promoter flag.
                    lEnt2 = (From x In bd.Entidades Where x.idColegiadoAlta = idColegiado AndAlso x.EsPromotor).ToList

                    ' Union uses the type's own equality. The following GroupBy on idEntidad still
                    ' keeps only one entity per id, sorted by RazonSocial.
                    lEnt3 = lEnt1.Union(lEnt2)
                    lEnt = lEnt3.GroupBy(Function(x) x.idEntidad).Select(Function(x) x.FirstOrDefault).OrderBy(Function(x) x.RazonSocial)
                Case "sociedades"
                    ' Only ArqInter rows with an idSdad count, and only project-company entities
                    ' are kept.
                    lEnt1 = (From x In bd.ArqInter Where x.idColegiado = idColegiado And x.idSdad.HasValue Select x.Entidades).Where(Function(x1) x1.EsProyectista).Distinct.ToList

                    lEnt2 = (From x In bd.Entidades Where x.idColegiadoAlta = idColegiado AndAlso x.EsProyectista).ToList

                    lEnt3 = lEnt1.Union(lEnt2)
                    lEnt = lEnt3.GroupBy(Function(x) x.idEntidad).Select(Function(x) x.FirstOrDefault).OrderBy(Function(x) x.RazonSocial)
                Case Else
                    ' Same shape as the promoter case, but walks Colaboradores and keeps only
                    ' entities flagged as collaborators.
                    lEnt1 = (From x In bd.ArqInter Where x.idColegiado = idColegiado Select x.Documentos).SelectMany(Function(x1) x1.Colaboradores).GroupBy(Function(x1) x1.idEntidad).Select(Function(x1) x1.FirstOrDefault).Select(Function(x2) x2.Entidades).Where(Function(x3) x3.EsColaborador).ToList

                    lEnt2 = (From x In bd.Entidades Where x.idColegiadoAlta = idColegiado AndAlso x.EsColaborador).ToList

                    lEnt3 = lEnt1.Union(lEnt2)
                    lEnt = lEnt3.GroupBy(Function(x) x.idEntidad).Select(Function(x) x.FirstOrDefault).OrderBy(Function(x) x.RazonSocial)
            End Select
            ' lEnt already holds one entity per id. GroupBy keeps first-appearance order, so this
            ' returns the same entities in RazonSocial order.
            Dim gr As List(Of KeyValuePair(Of Integer, IEnumerable(Of Entidades))) = lEnt.GroupBy(Function(ent) ent.idEntidad, Function(idEntidad, a) New KeyValuePair(Of Integer, IEnumerable(Of Entidades))(idEntidad, a)).ToList()
            Return gr.Select(Function(x) x.Value.First).ToList
        Catch ex As Exception
            ' Foreground errors are rethrown to ObtieneRegistrosAsync. In the background, each
            ' failure opens a new connection and retries. NumErr reaches 4 on the fourth failure,
            ' so at most four attempts run before the throw.
            If Not Background Then
                Throw New Exception(ex.Message, ex)
            Else
                NumErr += 1
                bd = bdCOASVD.Utilidades.NuevaConexion(False, False, Nothing)
                If NumErr <= 3 Then
                    GoTo Ini
                Else
                    Throw New Exception(ex.Message, ex)
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Paired with ObtieneCampoIndice, which names this table's key field.
    ''' </summary>
    Public ReadOnly Property NombreTablaBase As String Implements IApLineas.NombreTablaBase
        Get
            Return "Entidades"
        End Get
    End Property

    Sub Nuevo() Implements IApLineas.Nuevo
        ' Opens a blank ucEntidad. It passes 0 and Nothing where EnlaceEntidad passes the selected
        ' idEntidad.
        Dim abrir As ucEntidad = New ucEntidad(ApLineas.OtrosParametros)
        ' The control must sit inside a dxwInicio window, whose grupodoc receives the new tab.
        Dim _padre As dxwInicio = CType(Window.GetWindow(Me), dxwInicio)
        ApCabLin.AbrirUcCL(abrir, _padre.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, Nothing, True, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoApCL)

    End Sub

    Sub EstableceApLin(ApLin As ApLineas) Implements IApLineas.EstableceApLin
        ApLineas = ApLin
    End Sub

    Function ObtieneContexto(ByVal dcn As tsl5.Datos.DatosConexionCliente) As ObjectContext Implements IApLineas.ObtieneContexto
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    ''' <summary>
    ''' Assigned by EstableceApLin. Nearly every member reads it, so it must be set first.
    ''' </summary>
    Private WithEvents ApLineas As ApLineas

    Public Function ObtienePermisos() As Permisos Implements IApLineas.ObtienePermisos
        ' Every permission is granted unconditionally.
        Dim prm As New Permisos
        prm.Consultar = True
        prm.Nuevos = True
        prm.Otros = True
        prm.Modificar = True
        prm.Eliminar = True
        Return prm
    End Function

    Private Sub EnlaceEntidad(sender As Object, e As RoutedEventArgs)
        ' Reads the first selected row, so at least one row must be selected.
        Dim idEntidad As Integer = gc.SelectedItems(0).idEntidad
        Dim abrir As ucEntidad = New ucEntidad(ApLineas.OtrosParametros)
        Dim _padre As dxwInicio = CType(Window.GetWindow(Me), dxwInicio)
        ApCabLin.AbrirUcCL(abrir, _padre.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, idEntidad, True, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoApCL)
    End Sub

    ''' <summary>
    ''' Gives the host the grid that ObtieneRegistrosAsync fills.
    ''' </summary>
    Function ObtieneRejilla() As tsGridControl Implements IApLineas.ObtieneRejilla
        Return gc
    End Function

    Function ObtieneCampoIndice() As String Implements IApLineas.ObtieneCampoIndice
        Return "idEntidad"
    End Function

End Class
