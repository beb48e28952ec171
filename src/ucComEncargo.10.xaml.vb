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
    ''' Property shares the class name; VB allows this because constructors are named New.
    ''' </summary>
    Property Colegiado As String
End Class
