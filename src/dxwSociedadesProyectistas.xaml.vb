Imports DevExpress.Xpf.Core

''' <summary>
''' Lets the user pick the architects' company (Sociedades) an architect works for. The company
''' the architect took part with most recently comes selected. On Aceptar, idSdad holds the
''' chosen idSociedad and DialogResult is True.
''' </summary>
Public Class dxwSociedadesProyectistas

    Friend idSdad As Integer

    Public Sub New(ByVal bd As bdCOASVD.COASVDEntities, ByVal idColegiado As Integer)
        InitializeComponent()
        cbSociedad.ItemsSource = (From s In bd.Sociedades Order By s.RazonSocial Select s).ToList
        Dim ultima As Integer? = (From a In bd.ArqInter Where a.idColegiado = idColegiado AndAlso a.idSdad.HasValue
                                  Order By a.idDocumento Descending Select a.idSdad).FirstOrDefault
        If ultima.HasValue Then cbSociedad.EditValue = ultima.Value
    End Sub

    Private Sub btCancelar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btAceptar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If cbSociedad.EditValue Is Nothing Then
            DXMessageBox.Show("Seleccione la sociedad", "Atención")
            Exit Sub
        End If
        idSdad = CInt(cbSociedad.EditValue)
        Me.DialogResult = True
        Me.Close()
    End Sub

End Class
