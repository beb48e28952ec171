Imports DevExpress.Xpf.Core

''' <summary>
''' Registers a postal code not yet known, linked to a municipality of its province (its first
''' two digits) chosen by the user. The row is saved through a connection of its own, so the
''' caller finds it when it queries CodigosPostales again after a True DialogResult.
''' </summary>
Public Class dxwAgregarNuevoCodigoPostal

    Private _bd As bdCOASVD.COASVDEntities
    Private _CodigoPostal As String

    Public Sub New(ByVal CodigoPostal As String, ByVal BaseDatos As tsl5.Datos.BBDD, ByVal idColegiado As Integer)
        InitializeComponent()
        _bd = bdCOASVD.Utilidades.NuevaConexion(BaseDatos, False)
        _CodigoPostal = CodigoPostal
        teCodigoPostal.EditValue = CodigoPostal
        Dim prov As String = CodigoPostal.Substring(0, 2)
        cbMunicipio.ItemsSource = (From m In _bd.Municipios Where m.Provincias.CodigoProvincia = prov Order By m.Nombre Select m).ToList
    End Sub

    Private Sub btCancelar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btAceptar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If cbMunicipio.EditValue Is Nothing Then
                DXMessageBox.Show("Seleccione el municipio del código postal", "Atención")
                Exit Sub
            End If
            Dim cm As String = CStr(cbMunicipio.EditValue)
            Dim nuevo As New bdCOASVD.CodigosPostales
            nuevo.CodigoPostal = _CodigoPostal
            _bd.CodigosPostales.AddObject(nuevo)
            nuevo.Municipios = (From m In _bd.Municipios Where m.CodigoMunicipio = cm).First
            _bd.SaveChanges()
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            Call Comun.ErrorNoControlado("AgregarNuevoCodigoPostal", ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

End Class
