' Stand-in for the outside library's WPF value converters (namespace tsl5.Convertidores), declared as resources in ucDocumento.xaml.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace tsl5.Convertidores

    ''' <summary>True → Visible, False or Nothing → Collapsed; the other way round when Inverse.</summary>
    Public Class BooleanVisibilityConverter
        Implements IValueConverter

        Public Property Inverse As Boolean

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return If(CBool(If(value, False)) Xor Inverse, Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return (TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible) Xor Inverse
        End Function
    End Class

    ''' <summary>True when there is a value, False for Nothing.</summary>
    Public Class NullToBooleanConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return value IsNot Nothing
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

    ''' <summary>The opposite Boolean, both ways.</summary>
    Public Class BooleanInverse
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return Not CBool(If(value, False))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Not CBool(If(value, False))
        End Function
    End Class

    ''' <summary>A nullable Boolean as a Boolean: Nothing → False.</summary>
    Public Class NulloABooleano
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return CBool(If(value, False))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return value
        End Function
    End Class

    ''' <summary>A percentage as what is left to 100 (30 → 70), both ways; Nothing stays Nothing.</summary>
    Public Class PorcentajeAPorcentajeRestadoToEditValue
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing Then Return Nothing
            Return 100 - System.Convert.ToDouble(value, culture)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If value Is Nothing Then Return Nothing
            Return 100 - System.Convert.ToDouble(value, culture)
        End Function
    End Class

    ''' <summary>The first of the bound values that exists (not Nothing, unset or empty text).</summary>
    Public Class CualExisteConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Return values.FirstOrDefault(Function(v) v IsNot Nothing AndAlso v IsNot DependencyProperty.UnsetValue AndAlso v.ToString <> "")
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

    ''' <summary>The bound values joined into one text, with the parameter (default " ") between them.</summary>
    Public Class ValorCombinadoConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Return String.Join(If(parameter, " ").ToString, values.Select(Function(v) If(v Is Nothing OrElse v Is DependencyProperty.UnsetValue, "", v.ToString)))
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Return value.ToString.Split({If(parameter, " ").ToString}, StringSplitOptions.None)
        End Function
    End Class

    ''' <summary>Number, city and name as one text, "number - city - name", leaving out the missing ones.</summary>
    Public Class NumeroCiudadNombre
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Return String.Join(" - ", values.Where(Function(v) v IsNot Nothing AndAlso v IsNot DependencyProperty.UnsetValue AndAlso v.ToString <> ""))
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

    ' The three domain converters below are declared in ucDocumento.xaml but bound nowhere, so
    ' nothing says which values their domains hold; they convert nothing.

    Public Class DominioActualizarDocumento
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Throw New NotSupportedException
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

    Public Class DominioObservacionesTrabajo
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Throw New NotSupportedException
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

    Public Class DominioPlazoVisadoSOLDEREL
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Throw New NotSupportedException
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class

End Namespace
