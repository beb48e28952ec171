Imports System.ServiceModel

Imports bdCOASVD
Imports bdLocalVD
Imports DevExpress.Mvvm.Native
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports tsWPF

Partial Public Class ucComEncargo
    Inherits System.Windows.Controls.UserControl

End Class

Friend Class Colegiado
    Property id As Integer
    ''' <summary>
    ''' Text shown for the member, "Apellidos, Nombre Nº Colegiado: n" (DisplayMember in ucComEncargo.xaml and ucSolRegistro.xaml).
    ''' </summary>
    Property Nombre As String
End Class
