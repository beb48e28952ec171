' Collects a required description and cleans it so it can be used in a path. The description is
' stored in the Friend field _Descripcion for the caller to read. Cancelar closes with
' DialogResult False. Aceptar closes with True only when the cleaned text is non-empty.
Imports System
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TreeList
Imports System.Windows
Imports DevExpress.Xpf.Mvvm.UI

Public Class dxwNuevoElementoDesglose

    Private _NombreFicheroDefecto As String

    Friend _Descripcion As String

#Region "Metodos de Control de la Ventana"

    Private Sub dxw_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        teDescripcion.Focus()
    End Sub


    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btCancelar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()

    End Sub

    Private Sub btAceptar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            ' A Nothing EditValue becomes an empty string, so the emptiness check below rejects
            ' it.
            _Descripcion = If(teDescripcion.EditValue Is Nothing, "", teDescripcion.EditValue.ToString.Trim)

            ' Eliminará los caracteres NO válidos
            For Each Ch As Char In IO.Path.GetInvalidPathChars
                ' Each invalid character becomes a space rather than being removed, so text on
                ' either side stays separated.
                _Descripcion = _Descripcion.Replace(CStr(Ch), " ")
            Next
            ' Trimming again drops spaces the replacement created at either end, so text made only
            ' of invalid characters becomes empty and is rejected.
            _Descripcion = _Descripcion.Trim

            If _Descripcion <> "" Then

                Me.DialogResult = True
                Me.Close()

            Else
                DXMessageBox.Show("La descripción es obligatoria", "Atención")
            End If


        Catch ex As Exception
            ' On an exception the window stays open, and _Descripcion may hold a partly cleaned
            ' value.
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

#End Region

End Class
