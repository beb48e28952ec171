' Lists the colegiadosrelacionados rows whose idColegiadoPadre equals idColegiado in the gc grid,
' and opens a ucColegiado view for a new or selected relation as an IApLineas implementation
' driven by an ApLineas host. The host must call ObtieneContexto before EstableceDataContext,
' because that query reads bd. It must also call EstableceApLin before any view is opened, because
' every open reads its configuration, connection and parameters from ApLineas. Nuevo, the
' EnlaceColegiado handler and the Enlazar event all end in ApCabLin.AbrirUcCL with the same
' arguments, differing only in the id passed.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraRichEdit.API.Native
Imports System.Windows
Imports tsWPF

Public Class ucColegiados
    Implements IApLineas

    ''' <summary>
    ''' Set only by ObtieneContexto; until then it is Nothing, and EstableceDataContext's query
    ''' fails into its Catch.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities
    Public ReadOnly Property Titulo As String Implements IApLineas.Titulo
        Get
            Return "Colegiados"
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents so ApLineas_Enlazar receives Enlazar once EstableceApLin assigns it.
    ''' </summary>
    Private WithEvents ApLineas As ApLineas

    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional BackGround As Boolean = False) Implements IApLineas.EstableceDataContext
        Try
            ' ToList loads the rows once, so the ByRef DataContext and the grid share one list
            ' instance; on failure the message is shown and DataContext keeps its previous value.
            Dim ListaRelaciones = (From x In bd.colegiadosrelacionados Where x.idColegiadoPadre = idColegiado).ToList
            DataContext = ListaRelaciones
            gc.ItemsSource = ListaRelaciones
        Catch ex As Exception
            DXMessageBox.Show(ex.Message)
        End Try
    End Sub

    Public ReadOnly Property NombreTablaBase As String Implements IApLineas.NombreTablaBase
        Get
            Return "colegiadosrelacionados"
        End Get
    End Property

    Public Sub Nuevo() Implements IApLineas.Nuevo
        Dim ApCL As New ucColegiado
        Dim vtna As dxwInicio = CType(Window.GetWindow(Me), dxwInicio)
        ' Differs from the other openers only by passing Nothing instead of the current row's
        ' idRelacion; the hosting window must be a dxwInicio, whose grupodoc receives the view.
        ApCabLin.AbrirUcCL(ApCL, vtna.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, Nothing, True, Nothing, New ApCabLin.Diseño(AddressOf Comun.Diseño), New ApCabLin.ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
    End Sub


    Public Sub EstableceApLin(ApLin As ApLineas) Implements IApLineas.EstableceApLin
        ApLineas = ApLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApLineas.ObtieneContexto
        ' Uses only the first database of the connection and keeps the context in bd for later
        ' queries.
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Function ObtienePermisos() As Permisos Implements IApLineas.ObtienePermisos
        Return New Permisos With {.Consultar = True, .Nuevos = True, .Otros = True, .Modificar = True, .Eliminar = True}
    End Function

    Private Sub EnlaceColegiado(sender As Object, e As RoutedEventArgs)
        ' Requires a current grid row; with none, CurrentItem is Nothing and reading idRelacion
        ' throws.
        Dim idRel As String = CType(gc.CurrentItem, bdCOASVD.colegiadosrelacionados).idRelacion
        Dim ApCL As New ucColegiado
        Dim vtna As dxwInicio = CType(Window.GetWindow(Me), dxwInicio)
        ApCabLin.AbrirUcCL(ApCL, vtna.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, idRel, True, Nothing, New ApCabLin.Diseño(AddressOf Comun.Diseño), New ApCabLin.ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
    End Sub

    Public Function ObtieneRejilla() As tsGridControl Implements IApLineas.ObtieneRejilla
        Return gc
    End Function

    ''' <summary>
    ''' Names the same key field whose values are passed when opening a relation.
    ''' </summary>
    Public Function ObtieneCampoIndice() As String Implements IApLineas.ObtieneCampoIndice
        Return "idRelacion"
    End Function

    Private Sub ApLineas_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles ApLineas.Enlazar
        ' When Defecto is set, the current row opens whatever cell was used; otherwise only the
        ' nifcolegiadohijo column opens it, matched case-insensitively through ToLower, and other
        ' columns do nothing.
        If Defecto Then
            Dim idRel As String = CType(gc.CurrentItem, bdCOASVD.colegiadosrelacionados).idRelacion
            Dim ApCL As New ucColegiado
            Dim vtna As dxwInicio = CType(Window.GetWindow(Me), dxwInicio)

            ApCabLin.AbrirUcCL(ApCL, vtna.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, idRel, True, Nothing, New ApCabLin.Diseño(AddressOf Comun.Diseño), New ApCabLin.ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
        Else
            Select Case Celda.Column.FieldName.ToLower
                Case "nifcolegiadohijo"
                    Dim idRel As String = CType(gc.CurrentItem, bdCOASVD.colegiadosrelacionados).idRelacion
                    Dim ApCL As New ucColegiado
                    Dim vtna As dxwInicio = CType(Window.GetWindow(Me), dxwInicio)
                    ApCabLin.AbrirUcCL(ApCL, vtna.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros, idRel, True, Nothing, New ApCabLin.Diseño(AddressOf Comun.Diseño), New ApCabLin.ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
            End Select
        End If
    End Sub

End Class
