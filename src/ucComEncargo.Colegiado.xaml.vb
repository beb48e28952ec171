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
    ''' Text shown for the member, "Apellidos, Nombre Nº Colegiado: n" (DisplayMember in ucSolRegistro.xaml).
    ''' </summary>
    Property aqi As String
    ''' <summary>The same text, under the name ucComEncargo fills and sorts by.</summary>
    Property Nombre As String
        Get
            Return aqi
        End Get
        Set(value As String)
            aqi = value
        End Set
    End Property
End Class
