' Ties the company NIF cell of the tvArqInter grid to the Sociedades table: typed NIFs are checked
' against it, and the editor's button picks a company from a dialog. The button handler fills both
' NIFSdadTmp and RazonSocialSdadTmp on the focused ArqInter row.
Imports System.Windows
Imports System.Windows.Controls

Imports DevExpress.Mvvm.UI
Imports DevExpress.Mvvm.UI.Interactivity
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.DocumentViewer
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpf.PropertyGrid
Imports DevExpress.Mvvm.UI.ModuleInjection
Imports DevExpress.Xpf.Docking

Imports bdCOASVD
Imports bdLocalVD
Imports tsWPF
Imports tsBD.clsBD

Partial Public Class ucComEncargo
    Inherits System.Windows.Controls.UserControl
    Implements tsWPF.IApCabLin

#Region "Declaraciones Generales"
#End Region


    Private Sub tvArqInter_ValidateCell(sender As Object, e As DevExpress.Xpf.Grid.GridCellValidationEventArgs) Handles tvArqInter.ValidateCell
        If e.Cell.Property = "NIFSdadTmp" Then
            Dim nifSociedad As String = CStr(e.Value)
            ' A blank NIF is accepted (it removes the company); any other company NIF is accepted
            ' only if a row in Sociedades has exactly that NIF. Otherwise the cell stays invalid
            ' and shows the error until it is corrected.
            If nifSociedad.NothingAVacio.Trim <> "" AndAlso bd.Sociedades.Any(Function(x) x.NIF = nifSociedad) = False Then
                e.ErrorContent = "No existe la sociedad con ese cif"
                e.IsValid = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only when a row is focused and its idColegiado is positive, since the dialog lists
    ''' companies for that colegiado.
    ''' </summary>
    Private Sub beNIFSdadTmp_DefaultButtonClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles beNIFSdadTmp.DefaultButtonClick

        If gcArqInter.CurrentItem IsNot Nothing Then

            Dim ArqInter As ArqInter = gcArqInter.CurrentItem
            If ArqInter.idColegiado > 0 Then
                Dim ventana = New dxwSociedadesProyectistas(bd, ArqInter.idColegiado)
                If ventana.ShowDialog Then
                    ' Looked up with First, so the dialog's idSdad must name an existing company
                    ' row.
                    Dim Sdad = bd.Sociedades.First(Function(x) x.idSociedad = ventana.idSdad)
                    ArqInter.NIFSdadTmp = Sdad.NIF
                    ArqInter.RazonSocialSdadTmp = Sdad.RazonSocial

                    ' The open editor gets the same NIF and is posted before closing, so its value
                    ' agrees with the row field and goes through ValidateCell; RefreshRow then
                    ' redraws the row with the new company name.
                    tvArqInter.ActiveEditor.EditValue = ArqInter.NIFSdadTmp
                    tvArqInter.PostEditor()
                    tvArqInter.CloseEditor()
                    gcArqInter.RefreshRow(tvArqInter.FocusedRowHandle)
                End If
            End If
        End If
    End Sub
End Class
