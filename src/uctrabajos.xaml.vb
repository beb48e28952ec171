' Lists a colegiado's visado or registro jobs in one grid and the visible documents of the
' selected job in a second grid, hosted through the IApLineas contract of a tsWPF.ApLineas
' container. The container hands over its ApLineas instance and gets the COASVDEntities context bd
' from ObtieneContexto; every query here then goes through bd. EstableceDataContext loads the job
' list through ObtieneTrabajos1ArqAsync, which fills gcTrabajos and refreshes the document grid.
' An added save button writes edits to two job columns back. Clicks on grid cells or on the
' new-document button open job or document editors in tabs through AbrirUcCL or AbrirApEnPestaña.
Imports DevExpress.Mvvm
Imports DevExpress.Mvvm.UI.Interactivity
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Helpers
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports PKICOAS.TSException
Imports tsl5.Extensiones.StringExtensions
Imports tsWPF
Imports tsWPF.tsGridControl
Imports bdCOASVD
Imports bdCOASVD.Utilidades
Imports System.Data.Entity
Imports System.Windows

''' <summary>
''' Job list control driven by its ApLineas host. All database access shares the single context bd,
''' so any state loaded through one handler is visible to the others.
''' </summary>
Public Class ucTrabajos
    Implements IApLineas

#Region "Miembros Privados"
    ''' <summary>
    ''' Context created in ObtieneContexto and reused by every query and by Guardar_ItemClick's
    ''' SaveChanges. It must exist before any of them runs, and its connection is closed when the
    ''' control unloads.
    ''' </summary>
    Dim bd As COASVDEntities

#End Region

#Region "Miembros públicos"
    ''' <summary>
    ''' Selects visado mode (True) or registro mode (False). It decides the title, the Enumeraciones
    ''' code looked up in EstableceDataContext, the list requested from Trabajos1Aqr, and the
    ''' TrabajoVisado flag handed to every ucTrabajo opened from here. It must be set before the
    ''' first data load.
    ''' </summary>
    Friend TrabajosVisado As Boolean
#End Region

#Region "Propiedades"
    Public ReadOnly Property Titulo As String Implements IApLineas.Titulo
        Get
            If (TrabajosVisado) Then
                Return "Trabajos de visado"
            Else
                Return "Trabajos de registro"
            End If
        End Get
    End Property

    Public ReadOnly Property NombreTablaBase As String Implements IApLineas.NombreTablaBase
        Get
            ' Matches the row type Trabajos1Aqr that fills gcTrabajos, while ObtieneCampoIndice
            ' names its key column idTrabajo.
            Return "Trabajos1Aqr"
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents so that ApLineas_Cargado and ApLineas_Enlazar are bound to whatever
    ''' instance EstableceApLin assigns. Until then it is Nothing, and every member that reads dcfg,
    ''' dcn, ContenedorL or GrupoDocumentos would fail.
    ''' </summary>
    Private WithEvents ApLineas As tsWPF.ApLineas
#End Region

#Region "Métodos"
    ''' <summary>
    ''' Reloads the job list for the current mode and the Recientes check box. Any exception from
    ''' the lookup, such as First finding no Enumeraciones row, is caught and shown in a message
    ''' box.
    ''' </summary>
    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional ByVal BackGround As Boolean = False) Implements IApLineas.EstableceDataContext
        Try

            ' The enumeration id for the mode is looked up by code on each call, so a missing
            ' TIPTRA.VISADO or TIPTRA.REGISTRO row raises an exception from First and no list is
            ' loaded.
            Dim idTipo As Integer
            If (TrabajosVisado) Then


                idTipo = (From x In bd.Enumeraciones Where x.Codigo = "TIPTRA.VISADO").First.idEnumeracion
            Else
                idTipo = (From x In bd.Enumeraciones Where x.Codigo = "TIPTRA.REGISTRO").First.idEnumeracion
            End If
            ' ObtieneTrabajos1ArqAsync is an Async Sub, so this call returns at its first Await.
            ' On the non-background path it never awaits, so it runs to the end before returning.
            ' On the background path the Finally below runs while the query is still in progress.
            Me.ObtieneTrabajos1ArqAsync(bd,
                                        TrabajosVisado,
                                    idColegiado,
                                    idTipo,
                                    cbRecientes.IsChecked,
                                    BackGround)

        Catch Err As Exception
            DXMessageBox.Show(Err.Message, "Error")
        Finally
            ' Closes a splash screen left open by a failure before ObtieneTrabajos1ArqAsync could
            ' close its own.
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens an empty ucTrabajo in the main window's document group. The argument that
    ''' ApLineas_Enlazar fills with an idTrabajo is Nothing here, so no existing job is passed.
    ''' </summary>
    Public Sub Nuevo() Implements IApLineas.Nuevo
        Dim ucT As New ucTrabajo
        ucT.TrabajoVisado = TrabajosVisado
        ' Window.GetWindow(Me) is assumed to be a dxwInicio; another window type would make this
        ' assignment throw.
        Dim dxI As dxwInicio = Window.GetWindow(Me)
        AbrirUcCL(ucT, dxI.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, Nothing, True, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
    End Sub

    Public Sub EstableceApLin(ApLin As tsWPF.ApLineas) Implements IApLineas.EstableceApLin
        Me.ApLineas = ApLin
    End Sub

    ''' <summary>
    ''' Builds the context from the first database listed in dcn and keeps it in bd. Each call
    ''' replaces the previous context, so entities loaded earlier stay tied to the old one.
    ''' </summary>
    Public Function ObtieneContexto(ByVal dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApLineas.ObtieneContexto
        bd = NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    ''' <summary>
    ''' Grants query, create, edit and other actions but never delete.
    ''' </summary>
    Public Function ObtienePermisos() As tsWPF.Permisos Implements IApLineas.ObtienePermisos
        Dim Permisos As New tsWPF.Permisos
        Permisos.Consultar = True
        Permisos.Nuevos = True
        Permisos.Otros = True
        Permisos.Modificar = True
        Permisos.Eliminar = False
        Return Permisos
    End Function

    Public Function ObtieneRejilla() As tsGridControl Implements IApLineas.ObtieneRejilla
        Return gcTrabajos
    End Function

    ''' <summary>
    ''' Runs once the host has loaded. It binds the document grid's cell command, adds a Save
    ''' button, makes OcultarEnRecientes and DescripcionTrabajo editable, and hides the host's
    ''' select button.
    ''' </summary>
    Private Sub ApLineas_Cargado() Handles ApLineas.Cargado
        ' The same command is also assigned in gcDocumentos_Loaded, so a click on a document cell
        ' reaches SeleccionarDocumento whichever of the two runs first.
        gcDocumentos.ComandoDelegado = New DevExpress.Mvvm.DelegateCommand(Of Object)(AddressOf SeleccionarDocumento)
        'Agregamos los botones
        Dim btGuardar As New BarButtonItem
        btGuardar.Name = "btGuardar"
        btGuardar.Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/GrayScaleImages/Save/Save_16x16.png"))

        btGuardar.Hint = "Guardar"
        btGuardar.IsEnabled = True
        ApLineas.ContenedorL.BarraBotones.Items.Add(btGuardar)

        Dim ilGuardar As New BarButtonItemLink
        ilGuardar.Name = "ilGuardar"
        ilGuardar.BarItemName = btGuardar.Name
        ' The link is inserted at index 0 of the first bar, so Save appears before the host's own
        ' buttons. The link finds its item through BarItemName, which must equal btGuardar.Name.
        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Insert(0, ilGuardar)
        AddHandler btGuardar.ItemClick, AddressOf Guardar_ItemClick
        gcOcultarEnRecientes.AllowEditing = DefaultBoolean.True
        gcDescripcionTrabajo.AllowEditing = DefaultBoolean.True

        gcOcultarEnRecientes.ReadOnly = False
        gcDescripcionTrabajo.ReadOnly = False

        ApLineas.ContenedorL.btSeleccionar.IsVisible = False
    End Sub

    ''' <summary>
    ''' Writes the edited job fields back to the database, one job at a time, and refreshes the host
    ''' only if something changed.
    ''' </summary>
    Private Sub Guardar_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs)
        Try
            ' Commits the cell still being edited, so that its value is already in the row's _Mod
            ' fields before they are read.
            gcTrabajos.View.CommitEditing()
            ' ItemsSource holds the List(Of Trabajos1Aqr) set by ObtieneTrabajos1ArqAsync. Any
            ' other source type makes this cast throw, and the Catch reports it.
            Dim lTrabajos = CType(gcTrabajos.ItemsSource, List(Of Trabajos1Aqr))
            ' A row counts as modified when either of its change markers has a value. Rows never
            ' edited are skipped entirely.
            Dim QTrabajosModificados = From x In lTrabajos Where x._OcultarEnTrabajosRecientes_Mod.HasValue = True Or x._bDescripcionTrabajo_Mod.HasValue = True

            For Each t In QTrabajosModificados
                ' Each change is applied to the tracked Trabajos entity loaded again through bd,
                ' not to the grid row. A job deleted in the meantime makes First throw and stops
                ' the loop, leaving earlier rows already saved.
                Dim itTrabajo = (From x In bd.Trabajos Where x.idTrabajo = t.idTrabajo).First
                ' The description's marker is _bDescripcionTrabajo_Mod, while the new value is
                ' read from _DescripcionTrabajo_Mod.
                If t._bDescripcionTrabajo_Mod.HasValue Then
                    itTrabajo.DescripcionTrabajo = t._DescripcionTrabajo_Mod
                End If

                'OcultarEnTrabajosRecientes
                If t._OcultarEnTrabajosRecientes_Mod.HasValue Then
                    itTrabajo.OcultarEnTrabajosRecientes = t._OcultarEnTrabajosRecientes_Mod.Value
                End If

                ' Saving inside the loop commits each job separately. A failure on the third
                ' modified job, for example, leaves the first two stored.
                bd.SaveChanges()
            Next

            ' The query is lazy, so this Count evaluates it again over the same list.
            If QTrabajosModificados.Count > 0 Then
                ApLineas.RefrescaUC(False, True)
            End If

        Catch Ex As Exception
            DXMessageBox.Show(Ex.Message, "Error Guardando Cambios")
        End Try
    End Sub


    ''' <summary>
    ''' Opens the ucTrabajo editor for the clicked job row. Only the NTL, idTrabajo,
    ''' NumeroExpediente and ClaseTrabajo columns react, compared in lower case, and clicks on any
    ''' other column return at once.
    ''' </summary>
    Private Sub ApLineas_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles ApLineas.Enlazar
        Select Case Celda.Column.FieldName.ToLower
            Case "ntl", "idtrabajo", "numeroexpediente", "clasetrabajo"

            Case Else
                Exit Sub
        End Select
        ' RowData.Row is expected to be a Trabajos1Aqr, the type ObtieneTrabajos1ArqAsync loads
        ' into gcTrabajos.
        Dim x As Trabajos1Aqr = Celda.RowData.Row

        Dim ucT As New ucTrabajo
        ucT.TrabajoVisado = TrabajosVisado
        Dim dxI As dxwInicio = Window.GetWindow(Me)
        AbrirUcCL(ucT, dxI.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, x.idTrabajo, True, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
    End Sub

    ''' <summary>
    ''' Opens the editor that fits the clicked document row, for clicks on the number,
    ''' type-description or expedient columns only.
    ''' </summary>
    Private Sub SeleccionarDocumento(ByVal Celda As EditGridCellData)
        Try
            Select Case Celda.Column.FieldName.ToLower
                Case "nrl", "descripciontipodocumento", "numeroexpedientedocumento", "tiposdocumentos.descripcion", "descripciontipodocumentoextendida"

                Case Else
                    Exit Sub
            End Select
            Dim x As Documentos = Celda.RowData.Row
            'Insertamos la pestaña.
            Dim dxI As dxwInicio = Window.GetWindow(Me)
            ' The document is loaded again through bd by its id, so the tracked entity and its
            ' TiposDocumentos navigation are read rather than the grid row.
            Dim d = (From t In bd.Documentos Where t.idDocumento = x.idDocumento).First
            ' With a type row, the editor is chosen first by Clase (either certificate class opens
            ' ucDocumentoCFO), then by the lowercased type Codigo. Without one, the lowercased
            ' DescripcionTipoDocumento is matched against the same codes.
            If d.TiposDocumentos IsNot Nothing Then
                Select Case d.TiposDocumentos.Clase
                    Case TiposDocumentos.ClaseTipoDocumentoEnum.CertificadoEConOk, TiposDocumentos.ClaseTipoDocumentoEnum.CertificadoEConObservaciones
                        Dim uc As New ucDocumentoCFO(d.idTrabajo, Nothing, d.idDocumento)
                        AbrirApEnPestaña(uc, d.idDocumento, True)
                    Case Else
                        Select Case d.TiposDocumentos.Codigo.ToLower
                            Case "solicitud de registro"
                                Dim uc As New ucSolRegistro(d.idTrabajo)
                                uc.apclTR = Nothing
                                AbrirUcCL(uc, dxI.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, x.idDocumento, True, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
                            Case "comun.encargo prof."
                                Dim uc As New ucComEncargo(d.idTrabajo)
                                AbrirUcCL(uc, dxI.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, x.idDocumento, True, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
                            Case "ad.guma"
                                Dim uc As New ucDocumentoDesglosado(d.idTrabajo, Nothing, d.idDocumento)
                                ' ucDocumentoDesglosado is opened with an empty string as the
                                ' second argument in this branch, while the branch without a type
                                ' row passes d.idDocumento.
                                AbrirApEnPestaña(uc, "", True)
                            Case Else
                                Dim uc As New ucDocumento(d.idTrabajo, Nothing)
                                AbrirUcCL(uc, dxI.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, x.idDocumento, True, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
                        End Select
                End Select
            Else
                Select Case d.DescripcionTipoDocumento.ToLower
                    Case "solicitud de registro"
                        Dim uc As New ucSolRegistro(d.idTrabajo)
                        uc.apclTR = Nothing
                        AbrirUcCL(uc, dxI.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, x.idDocumento, True, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
                    Case "comun.encargo prof."
                        Dim uc As New ucComEncargo(d.idTrabajo)
                        AbrirUcCL(uc, dxI.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, x.idDocumento, True, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
                    Case "ad.guma"
                        Dim uc As New ucDocumentoDesglosado(d.idTrabajo, Nothing, d.idDocumento)
                        AbrirApEnPestaña(uc, d.idDocumento, True)
                    Case Else
                        Dim uc As New ucDocumento(d.idTrabajo, Nothing)
                        AbrirUcCL(uc, dxI.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, x.idDocumento, True, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
                End Select
            End If
        Catch Err As Exception
            ' The control's type name is appended so the message shows where the failure came
            ' from.
            DXMessageBox.Show(Err.Message & vbCrLf & Me.GetType.ToString, "Error")
        End Try

    End Sub

#End Region

    Public Function ObtieneCampoIndice() As String Implements IApLineas.ObtieneCampoIndice
        Return "idTrabajo"
    End Function

    ''' <summary>
    ''' Late-bound on sender, so whatever raises this event must expose a ComandoDelegado member.
    ''' </summary>
    Private Sub gcDocumentos_Loaded(sender As Object, e As RoutedEventArgs)
        sender.ComandoDelegado = New DelegateCommand(Of Object)(AddressOf SeleccionarDocumento)
    End Sub

    Private Sub cbRecientes_Checked(sender As Object, e As RoutedEventArgs)
        ' Toggling Recientes reloads the list immediately with the new filter, through the same
        ' path as the host's own load.
        EstableceDataContext(Me.DataContext)
    End Sub

    ''' <summary>
    ''' Closes only the connection of the shared context, and only if one was created and is open.
    ''' The context object itself stays in bd.
    ''' </summary>
    Private Sub ucTrabajos_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If bd IsNot Nothing Then
            If bd.Connection.State = ConnectionState.Open Then
                bd.Connection.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the documents of the selected job, or clears the detail grid when no job is selected.
    ''' ObtieneTrabajos1ArqAsync calls it with Nothing arguments after each reload, so neither
    ''' argument is read.
    ''' </summary>
    Private Sub gcTrabajos_CurrentItemChanged(sender As Object, e As DevExpress.Xpf.Grid.CurrentItemChangedEventArgs)
        Try
            If gcTrabajos.CurrentItem Is Nothing Then
                lgDocumentos.Header = "Documentos del trabajo"
                gcDocumentos.ItemsSource = Nothing
            Else
                Dim Trabajo As Trabajos1Aqr = gcTrabajos.CurrentItem
                ' FicherosColegiados is loaded eagerly with the documents. ToList runs the query,
                ' so the ArqInter filter below is evaluated in memory.
                Dim lDocumentos = (From x In bd.Documentos.Include(Function(x) x.FicherosColegiados) Where x.idTrabajo = Trabajo.idTrabajo).ToList
                ' A document is shown when it has no ArqInter entries at all, or when one of them
                ' belongs to the current idColegiado. For example, a document shared only between
                ' other colegiados is hidden.
                Dim Documentos = From x In lDocumentos Where x.ArqInter.Any = False Or x.ArqInter.Any(Function(y) y.idColegiado = idColegiado)
                gcDocumentos.ItemsSource = Documentos.ToList
                ' The number suffix is added only when NTL.NothingAVacio is not empty. A job with
                ' NTL 123 gets a header ending in (Nº 123).
                If Trabajo.NTL.NothingAVacio = "" Then
                    lgDocumentos.Header = "Documentos del Trabajo " & Trabajo.DescripcionTrabajo
                Else
                    lgDocumentos.Header = "Documentos del Trabajo " & Trabajo.DescripcionTrabajo & " (Nº " & Trabajo.NTL & ")"
                End If
            End If
        Catch ex As Exception
            ' On failure the panel is reset to the same state as when nothing is selected.
            lgDocumentos.Header = "Documentos del trabajo"
            gcDocumentos.ItemsSource = Nothing
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Decides which document a new-document request for the selected job should create, checks the
    ''' rules for that class, and opens the matching editor. With no job selected, nothing happens.
    ''' </summary>
    Private Sub btNuevoDocumento_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btNuevoDocumento.ItemClick
        Try
            If gcTrabajos.CurrentItem IsNot Nothing Then
                Dim Trabajo As Trabajos1Aqr = gcTrabajos.CurrentItem
                Dim _Trabajo = (From x In bd.Trabajos Where x.idTrabajo = Trabajo.idTrabajo).First
                Dim ClaseDocumento As Integer?
                Dim TipoDocumento As TiposDocumentos = Nothing

                ' A job whose first class-specific document is still missing skips the dialog. For
                ' example, a visado job with no Visado-class document gets ClaseDocumento Visado
                ' and the COMUN.ENCARGO PROF. type of its own work group.
                If _Trabajo.Enumeraciones.Codigo = "TIPTRA.VISADO" Then
                    'Miramos si ya está la solicitud de visado.
                    If Not _Trabajo.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.TiposDocumentos.Clase = TiposDocumentos.ClaseTipoDocumentoEnum.Visado) Then
                        ' ClaseDocumento holds a Clase value, not a type id. The Select below
                        ' switches on document class, while TipoDocumento carries the actual type
                        ' row.
                        ClaseDocumento = TiposDocumentos.ClaseTipoDocumentoEnum.Visado
                        TipoDocumento = (From td In bd.TiposDocumentos Select td Where td.Codigo = "COMUN.ENCARGO PROF." And td.idGrupoTrabajo = _Trabajo.idGrupoTrabajo).First
                    End If
                Else
                    If Not _Trabajo.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.TiposDocumentos.Clase = TiposDocumentos.ClaseTipoDocumentoEnum.Registro) Then
                        ClaseDocumento = TiposDocumentos.ClaseTipoDocumentoEnum.Registro
                        ' First throws when the work group has no SOLICITUD DE REGISTRO type, and
                        ' the outer Catch shows that message.
                        TipoDocumento = (From td In bd.TiposDocumentos Select td Where td.Codigo = "SOLICITUD DE REGISTRO" And td.idGrupoTrabajo = _Trabajo.idGrupoTrabajo).First
                    End If
                End If

                ' Only when neither forced case applied does the user choose a type from those
                ' offered for the job's work group.
                If ClaseDocumento Is Nothing Then
                    Dim d As New dxwSeleccionarTipoDocumento(bd, _Trabajo.idGrupoTrabajo)
                    If d.ShowDialog Then
                        TipoDocumento = d.Tipo

                        ' The chosen type's Clase drives the Select below, including the
                        ' DocumentoDesglosado case. Cancelling the dialog leaves ClaseDocumento as Nothing, so
                        ' nothing opens.
                        ClaseDocumento = TipoDocumento.Clase
                    End If
                End If

                If ClaseDocumento IsNot Nothing Then
                    Select Case ClaseDocumento
                        Case TiposDocumentos.ClaseTipoDocumentoEnum.Visado
                            ' A visado communication requires the job's CodigoMunicipio. Without
                            ' it only a warning is shown.
                            If _Trabajo.CodigoMunicipio Is Nothing Then
                                DXMessageBox.Show("La población es obligatoria", "Atención", System.Windows.MessageBoxButton.OK)
                            Else
                                ' Existing documents of the same type in any state other than 9,
                                ' 12 or 1 block a new one, so a job can have at most one such
                                ' communication open.
                                If _Trabajo.Documentos.Where(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.idTipoDocumento = TipoDocumento.idTipoDocumento AndAlso x.idEstado <> 9 And x.idEstado <> 12 And x.idEstado <> 1).Count = 0 Then
                                    ' Every item of GrupoDocumentos is cast to DocumentPanel. The
                                    ' loop only detects whether a new-communication tab for this
                                    ' same job is already open, matching on the panel Tag and the
                                    ' job id of its ucComEncargo.
                                    Dim DocumentosGrupos = From p In ApLineas.GrupoDocumentos.Items Select p
                                    Dim qDoc = From p In DocumentosGrupos Select CType(p, DocumentPanel)
                                    Dim ldocumentos As List(Of DocumentPanel) = qDoc.Where(Function(p) p.Tag = "ucComEncargo.Comunicación Encargo.NUEVO").ToList
                                    Dim PestañaAbierta As Boolean = False
                                    For Each dp As DocumentPanel In ldocumentos
                                        Dim CL As ContenedorCabLin = dp.Content

                                        If CType(CL.Aplicacion.uc, ucComEncargo).idTr = _Trabajo.idTrabajo Then
                                            PestañaAbierta = True
                                            Exit For
                                        End If
                                    Next
                                    Dim ucS As New ucComEncargo(_Trabajo.idTrabajo)
                                    ucS.apclTR = Nothing
                                    Dim dxI As dxwInicio = Window.GetWindow(Me)
                                    ' The array argument passes the string ucTrabajo.<idTrabajo>.
                                    ' The open-tab result goes into the slot where other calls
                                    ' pass True.
                                    AbrirUcCL(ucS, dxI.grupodoc, {"ucTrabajo." & _Trabajo.idTrabajo.ToString},
                                          ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, Nothing, PestañaAbierta, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
                                Else
                                    DXMessageBox.Show("El trabajo actual tiene una comunicación de encargo pendiente de visado o en preparación. Modifique ésta en vez de generar una nueva.", "Atención", System.Windows.MessageBoxButton.OK)
                                End If
                            End If
                        Case TiposDocumentos.ClaseTipoDocumentoEnum.Registro
                            ' Unlike the visado case, any existing document of this type blocks a
                            ' new request, whatever its state.
                            If Not _Trabajo.Documentos.ToList.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.idTipoDocumento = TipoDocumento.idTipoDocumento) Then
                                Dim DocumentosGrupos = From p In ApLineas.GrupoDocumentos.Items Select p
                                Dim qDoc = From p In DocumentosGrupos Select CType(p, DocumentPanel)
                                Dim ldocumentos As List(Of DocumentPanel) = qDoc.Where(Function(p) p.Tag = "ucSolRegistro.Solicitud de Registro.NUEVO").ToList
                                Dim PestañaAbierta As Boolean = False
                                For Each dp As DocumentPanel In ldocumentos
                                    Dim CL As ContenedorCabLin = dp.Content
                                    If CType(CL.Aplicacion.uc, ucSolRegistro).idTr = _Trabajo.idTrabajo Then
                                        PestañaAbierta = True
                                        Exit For
                                    End If
                                Next
                                Dim ucS As New ucSolRegistro(_Trabajo.idTrabajo)
                                ucS.apclTR = Nothing
                                Dim dxI As dxwInicio = Window.GetWindow(Me)
                                AbrirUcCL(ucS, dxI.grupodoc, {"ucTrabajo." & _Trabajo.idTrabajo.ToString},
                                      ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, Nothing, PestañaAbierta, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
                            Else
                                DXMessageBox.Show("El trabajo actual ya tiene una solicitud de registro.", "Atención", System.Windows.MessageBoxButton.OK)
                            End If
                        ' The pending-document warning is informational only. Execution continues
                        ' to the work-group and town checks whatever the answer.
                        Case TiposDocumentos.ClaseTipoDocumentoEnum.DocumentoDesglosado
                            ' Documents of this type in state 4 or lower, or in state 10, count as
                            ' pending.
                            If _Trabajo.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.idTipoDocumento = TipoDocumento.idTipoDocumento AndAlso (x.idEstado <= 4 Or x.idEstado = 10)) Then
                                DXMessageBox.Show("Atención, ya existe un Documento Administrativo para el procedimiento de tramitación por parte de NORTHWIND ante la GUMA pendiente de envío. Sólo debe enviar uno nuevo si hay una comunicación de encargo nueva.", "Atención")
                            End If
                            ' The configured list is wrapped in commas so the match below works on
                            ' whole codes. With ValorAlfabetico1 "A1,B2", the text becomes
                            ' ",A1,B2,"; code B2 matches as ",B2,", while code B matches nothing.
                            Dim TiposDocumentosRestringidos As String = "," & (From x In bd.Enumeraciones Where x.Codigo = "CONF.GTGUMA").First.ValorAlfabetico1 & ","
                            Dim GTGUMA As GruposTrabajo = Nothing
                            If _Trabajo.idGrupoTrabajo IsNot Nothing Then
                                GTGUMA = (From x In bd.GruposTrabajo Where x.idGrupoTrabajo = _Trabajo.idGrupoTrabajo).FirstOrDefault
                            End If
                            If GTGUMA IsNot Nothing AndAlso TiposDocumentosRestringidos.Contains("," & GTGUMA.Codigo & ",") Then
                                ' Only jobs whose NombrePoblacion reads SEVILLA, in any case, may
                                ' continue. A missing town becomes empty and is rejected.
                                If _Trabajo.NombrePoblacion.NothingAVacio.ToUpper = "SEVILLA" Then
                                    Dim DocumentosGrupos = From p In ApLineas.GrupoDocumentos.Items Select p
                                    Dim qDoc = From p In DocumentosGrupos Select CType(p, DocumentPanel)
                                    ' Panels of this kind hold a ContenedorAplicacion, whose
                                    ' _Aplicacion is cast to ucDocumentoDesglosado to compare job
                                    ' ids.
                                    Dim ldocumentos As List(Of DocumentPanel) = qDoc.Where(Function(p) p.Tag = "DocumentoDesglosado.Nuevo").ToList
                                    Dim PestañaAbierta As Boolean = False
                                    For Each dp As DocumentPanel In ldocumentos
                                        Dim CL As ContenedorAplicacion = dp.Content

                                        If CType(CL._Aplicacion, ucDocumentoDesglosado).idTr = _Trabajo.idTrabajo Then
                                            PestañaAbierta = True
                                            Exit For
                                        End If
                                    Next
                                    Dim ucD As New ucDocumentoDesglosado(_Trabajo.idTrabajo, TipoDocumento.idTipoDocumento, Nothing)
                                    AbrirApEnPestaña(ucD, "", PestañaAbierta)
                                Else
                                    DXMessageBox.Show("Este servicio solo está disponible para trabajos en el municipio de Sevilla capital", "Atención")
                                End If
                            Else
                                DXMessageBox.Show("Este servicio no está disponible para este tipo de trabajo", "Atención")
                            End If
                        Case TiposDocumentos.ClaseTipoDocumentoEnum.CertificadoEConOk, TiposDocumentos.ClaseTipoDocumentoEnum.CertificadoEConObservaciones
                            ' Any document of this type in a state other than 1, 9 or 12 counts as
                            ' pending. For example, state 10 blocks a new certificate, while state
                            ' 9 does not.
                            If _Trabajo.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.idTipoDocumento = TipoDocumento.idTipoDocumento AndAlso (x.idEstado <> 1 AndAlso x.idEstado <> 9 AndAlso x.idEstado <> 12 OrElse x.idEstado = 10)) Then
                                DXMessageBox.Show("Atención, ya existe un " & TipoDocumento.Descripcion & " pendiente.", "Atención")
                            Else
                                ' Same comma-delimited work-group filter as in the
                                ' DocumentoDesglosado case, read from CONF.GTCFO.
                                Dim TiposDocumentosRestringidos As String = "," & (From x In bd.Enumeraciones Where x.Codigo = "CONF.GTCFO").First.ValorAlfabetico1 & ","
                                Dim GTCFO As GruposTrabajo = Nothing
                                If _Trabajo.idGrupoTrabajo IsNot Nothing Then
                                    GTCFO = (From x In bd.GruposTrabajo Where x.idGrupoTrabajo = _Trabajo.idGrupoTrabajo).FirstOrDefault
                                End If
                                If GTCFO IsNot Nothing AndAlso TiposDocumentosRestringidos.Contains("," & GTCFO.Codigo & ",") Then

                                    'Comprobar Porcentaje de intervencion
                                    Dim objComunEncargo As Documentos = _Trabajo.Documentos.Where(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.TiposDocumentos.Clase = TiposDocumentos.ClaseTipoDocumentoEnum.Visado).OrderByDescending(Function(x) x.FechaCreacion).FirstOrDefault
                                    If objComunEncargo IsNot Nothing AndAlso objComunEncargo.ArqInter.Any Then
                                        If Not objComunEncargo.ArqInter.Any(Function(x) x.PorcentajeDIREOBRA > 0) Then
                                            Throw New PKICOAS.TSException("La comunicación de encargo no tiene definido ningún % de intervención para la fase DIRECCION DE OBRA", "ERROR_COMUN", Nothing)
                                        End If
                                    End If
                                    Dim DocumentosGrupos = From p In ApLineas.GrupoDocumentos.Items Select p
                                    Dim qDoc = From p In DocumentosGrupos Select CType(p, DocumentPanel)
                                    Dim ldocumentos As List(Of DocumentPanel) = qDoc.Where(Function(p) p.Tag = "DocumentoCFO.Nuevo").ToList
                                    Dim PestañaAbierta As Boolean = False
                                    For Each dp As DocumentPanel In ldocumentos
                                        Dim CL As ContenedorAplicacion = dp.Content

                                        If CType(CL._Aplicacion, ucDocumentoCFO).idTr = _Trabajo.idTrabajo Then
                                            PestañaAbierta = True
                                            Exit For
                                        End If
                                    Next
                                    Dim ucD As New ucDocumentoCFO(_Trabajo.idTrabajo, TipoDocumento.idTipoDocumento, Nothing)
                                    AbrirApEnPestaña(ucD, "", PestañaAbierta)
                                Else
                                    DXMessageBox.Show("Este tipo de documento no está disponible para este tipo de trabajo", "Atención")
                                End If
                            End If

                        Case Else
                            Dim NuevoDocumento As Boolean = True
                            ' In a registro job, any typed document other than the SOLICITUD DE
                            ' REGISTRO blocks another, so such a job holds at most one further
                            ' document.
                            If _Trabajo.Enumeraciones.Codigo = "TIPTRA.REGISTRO" Then
                                If _Trabajo.Documentos.ToList.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.TiposDocumentos.Codigo <> "SOLICITUD DE REGISTRO") Then
                                    DXMessageBox.Show("Sólo se permite un documento por trabajo de registro.", "Atención", System.Windows.MessageBoxButton.OK)
                                    NuevoDocumento = False
                                End If
                            End If
                            If NuevoDocumento Then
                                Dim DocumentosGrupos = From p In ApLineas.GrupoDocumentos.Items Select p
                                Dim qDoc = From p In DocumentosGrupos Select CType(p, DocumentPanel)
                                ' Unlike the other kinds, an open ucDocumento tab only matches
                                ' when both the job and the document type are the same.
                                Dim ldocumentos As List(Of DocumentPanel) = qDoc.Where(Function(p) p.Tag = "ucDocumento.Documento.NUEVO").ToList
                                Dim PestañaAbierta As Boolean = False
                                For Each dp As DocumentPanel In ldocumentos
                                    Dim CL As ContenedorCabLin = dp.Content
                                    Dim ucD As ucDocumento = CL.Aplicacion.uc
                                    If ucD.idTr = _Trabajo.idTrabajo Then
                                        If ucD._TipoDocumento.idTipoDocumento = TipoDocumento.idTipoDocumento Then
                                            PestañaAbierta = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                Dim ucT As New ucDocumento(_Trabajo.idTrabajo, TipoDocumento)
                                Dim dxI As dxwInicio = Window.GetWindow(Me)
                                AbrirUcCL(ucT, dxI.grupodoc, {"ucTrabajo." & _Trabajo.idTrabajo.ToString},
                                                                  ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, Nothing, PestañaAbierta, Nothing, New Diseño(AddressOf Comun.Diseño), New ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
                            End If

                    End Select
                End If
            End If
        Catch Err As Exception
            DXMessageBox.Show(Err.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the job list for the given mode, colegiado and Recientes filter into gcTrabajos and
    ''' DataContext. With BackGround set, the host container is disabled while the query runs on a
    ''' pool thread. Otherwise the query runs on the calling thread behind a splash screen.
    ''' </summary>
    Public Async Sub ObtieneTrabajos1ArqAsync(bd As COASVDEntities, TrabajosVisados As Boolean, idColegiado As Integer, idTipo As Integer, Recientes As Boolean, BackGround As Boolean)
        Try
            Dim lTrabajos As New List(Of Trabajos1Aqr)
            If BackGround Then
                ApLineas.ContenedorL.IsEnabled = False
                ' The lambda assigns the captured local, so lTrabajos is only read after the Await
                ' completes.
                Await Task.Run(Sub() lTrabajos = Trabajos1Aqr.ObtieneTrabajos1Arq(bd, TrabajosVisados,
                    idColegiado,
                    Recientes))
            Else
                ' The splash screen is shown only if one is not already up, and its text is then
                ' updated either way.
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If
                DXSplashScreen.SetState("Obteniendo trabajos...")

                lTrabajos = Trabajos1Aqr.ObtieneTrabajos1Arq(bd, TrabajosVisados,
                    idColegiado,
                    Recientes)
            End If
            gcTrabajos.ItemsSource = lTrabajos
            ' Called directly so the document panel matches the new list right away, even if the
            ' grid raises no change event.
            gcTrabajos_CurrentItemChanged(Nothing, Nothing)
            Me.DataContext = lTrabajos
        Catch ex As Exception
            ' Shown here: an Async Sub hands no exception back to its caller.
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ' Runs on both paths, so the container is re-enabled even when loading failed.
            ApLineas.ContenedorL.IsEnabled = True
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try
    End Sub
End Class
