Imports DevExpress.Xpf.Core

''' <summary>
''' Lets the user pick one of the "other phases" (enumerations of group "DOF") of the work's group,
''' whose code they carry in ValorAlfabetico1. On Aceptar, Fase holds the chosen one and
''' DialogResult is True.
''' </summary>
Public Class dxwSeleccionarOtrasFases

    Friend Fase As bdCOASVD.Enumeraciones

    Private _Fases As List(Of bdCOASVD.Enumeraciones)

    Public Sub New(ByVal bd As bdCOASVD.COASVDEntities, ByVal Trabajo As bdCOASVD.Trabajos)
        InitializeComponent()
        Dim grupo As String = Trabajo.GruposTrabajo.Codigo
        _Fases = (From x In bd.Enumeraciones Where x.GruposEnumeraciones.Grupo = "DOF" And x.ValorAlfabetico1 = grupo Order By x.Orden Select x).ToList
        cbFase.ItemsSource = _Fases
    End Sub

    Private Sub btCancelar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btAceptar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If cbFase.EditValue Is Nothing Then
            DXMessageBox.Show("Seleccione la fase", "Atención")
            Exit Sub
        End If
        Dim id As Integer = CInt(cbFase.EditValue)
        Fase = _Fases.First(Function(x) x.idEnumeracion = id)
        Me.DialogResult = True
        Me.Close()
    End Sub

End Class
