Imports DevExpress.Xpf.Core

''' <summary>
''' Lets the user pick the type of a new document among those of the work's group. On Aceptar,
''' Tipo holds the chosen type and DialogResult is True.
''' </summary>
Public Class dxwSeleccionarTipoDocumento

    Friend Tipo As bdCOASVD.TiposDocumentos

    Private _Tipos As List(Of bdCOASVD.TiposDocumentos)

    Public Sub New(ByVal bd As bdCOASVD.COASVDEntities, ByVal idGrupoTrabajo As Integer?)
        InitializeComponent()
        _Tipos = (From td In bd.TiposDocumentos Where td.idGrupoTrabajo = idGrupoTrabajo Order By td.Descripcion Select td).ToList
        cbTipo.ItemsSource = _Tipos
    End Sub

    Private Sub btCancelar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btAceptar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If cbTipo.EditValue Is Nothing Then
            DXMessageBox.Show("Seleccione el tipo de documento", "Atención")
            Exit Sub
        End If
        Dim id As Integer = CInt(cbTipo.EditValue)
        Tipo = _Tipos.First(Function(t) t.idTipoDocumento = id)
        Me.DialogResult = True
        Me.Close()
    End Sub

End Class
