Imports DevExpress.Xpf.Core

''' <summary>
''' Lets the user pick one of the municipalities that share a postal code. On Aceptar,
''' CodigoMunicipio holds the chosen one and DialogResult is True.
''' </summary>
Public Class dxwMunicipios

    Friend CodigoMunicipio As String

    Public Sub New(ByVal bd As bdCOASVD.COASVDEntities, ByVal CodigoPostal As String)
        InitializeComponent()
        cbMunicipio.ItemsSource = (From c In bd.CodigosPostales Where c.CodigoPostal = CodigoPostal Select c.Municipios).ToList.OrderBy(Function(m) m.Nombre).ToList
    End Sub

    Private Sub btCancelar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btAceptar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If cbMunicipio.EditValue Is Nothing Then
            DXMessageBox.Show("Seleccione el municipio", "Atención")
            Exit Sub
        End If
        CodigoMunicipio = CStr(cbMunicipio.EditValue)
        Me.DialogResult = True
        Me.Close()
    End Sub

End Class
