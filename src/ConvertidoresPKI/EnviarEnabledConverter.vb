' Turns a numeric state bound from the view into a Boolean that is true only for state 4, so it
' can drive an enabled flag. Conversion back returns the value unchanged.
Imports System.Globalization
Imports System.Windows.Data

Namespace ConvertidoresPKI
Public Class EnviarEnabledConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' The Object is converted implicitly, so a boxed number or numeric string such as "4"
            ' works, Nothing becomes 0 and gives False, and unconvertible input falls to the
            ' Catch.
            Dim estado As Integer = value
            Select Case estado
                Case 4
                    Return True
                Case Else
                    Return False
            End Select
        Catch
            Return False
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace
