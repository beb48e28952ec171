' Asks for a key and uses it to generate a certificate for the colegiado and related record given
' to the constructor, by calling EnlacePKI.GeneraCertificado with the shared entity context. The
' constructor stores the context and records. Accepting first rejects a blank key, then generates
' and closes the window. A failed generation keeps the window open and reports the error according
' to its message text.
Imports System
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TreeList
Imports System.Windows
Imports DevExpress.Xpf.Mvvm.UI

Public Class dxwAgregarNuevoCertificado

    Friend Clave As String

#Region "Variables"

    Private _bd As bdCOASVD.COASVDEntities

    Private _clg As bdCOASVD.Colegiados

    Private _cert As bdCOASVD.certificadosrelacionados
    Private _crel As bdCOASVD.colegiadosrelacionados

#End Region


#Region "Metodos de Control de la Ventana"

    Private Sub dxwAgregarNuevoCertificado_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        teClave.Focus()
    End Sub


    Private Sub dxwAgregarNuevoCertificado_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub


    ''' <summary>
    ''' Stores the context, colegiado and related record, which btAceptar_Click later passes
    ''' unchanged to EnlacePKI.GeneraCertificado.
    ''' </summary>
    Public Sub New(ByVal bd As bdCOASVD.COASVDEntities, ByVal clg As bdCOASVD.Colegiados, ByVal crel As bdCOASVD.colegiadosrelacionados)

        InitializeComponent()

        _bd = bd
        _clg = clg
        _crel = crel

    End Sub


    Private Sub btCancelar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()

    End Sub

    Private Sub btAceptar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            ' EditText is trimmed before the check, so a key made only of spaces is rejected
            ' before any generation is attempted.
            If teClave.EditValue Is Nothing OrElse teClave.EditText.Trim = "" Then
                DXMessageBox.Show("Debe introducir la clave para la generación del certificado", "Atención")
                Exit Sub
            End If

            Call EnlacePKI.GeneraCertificado(_bd, CStr(teClave.EditValue), _clg, False, _crel)

            ' A successful generation closes with DialogResult False, the same value Cancelar
            ' sets.
            Me.DialogResult = False
            Me.Close()

        Catch ex As Exception

            ' The message is lowercased before matching. A message containing "cancelado" is
            ' ignored silently. One containing "certificado ya emitido" is shown but not passed to
            ' ErrorNoControlado. Any other message is both logged and shown.
            If Not ex.Message.ToLower.Contains("cancelado") Then

                If Not ex.Message.ToLower.Contains("certificado ya emitido") Then
                    Call Comun.ErrorNoControlado("GeneraCertificado", ex)
                End If

                DXMessageBox.Show(ex.Message, "Error")

            End If

        End Try

    End Sub

#End Region

End Class
