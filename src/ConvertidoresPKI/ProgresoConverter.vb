' Passes a bound value through only when it is a boxed Integer and returns True for anything
' DirectCast rejects.
Imports System.Globalization
Imports System.Windows.Data

Namespace ConvertidoresPKI
Public Class ProgresoConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' DirectCast accepts only an actual Integer, so a Long, Double or numeric string
            ' throws and returns True, while Nothing becomes 0.
            Return DirectCast(value, Integer)
        Catch
            Return True
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace
