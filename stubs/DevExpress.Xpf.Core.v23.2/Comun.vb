' Stand-in for the DevExpress WPF v23.2 controls (core): shared helpers of the stand-in (dependency property registration, row values).
Imports System.ComponentModel
Imports System.Windows

Namespace DevExpress.Xpf.Core

    Friend Module Propiedades

        Function Reg(Of T)(nombre As String, dueño As Type, Optional defecto As T = Nothing, Optional cambio As PropertyChangedCallback = Nothing, Optional dosVias As Boolean = False) As DependencyProperty
            Dim md As New FrameworkPropertyMetadata(defecto, cambio)
            md.BindsTwoWayByDefault = dosVias
            Return DependencyProperty.Register(nombre, GetType(T), dueño, md)
        End Function

        Function RegAdjunta(Of T)(nombre As String, dueño As Type, Optional defecto As T = Nothing, Optional heredable As Boolean = False) As DependencyProperty
            Return DependencyProperty.RegisterAttached(nombre, GetType(T), dueño,
                New FrameworkPropertyMetadata(defecto, If(heredable, FrameworkPropertyMetadataOptions.Inherits, FrameworkPropertyMetadataOptions.None)))
        End Function

        ''' <summary>Lee un campo de una fila; el nombre admite rutas con puntos ("Colegiados.NIF").</summary>
        Function LeeCampo(fila As Object, ruta As String) As Object
            Dim o = fila
            If String.IsNullOrEmpty(ruta) Then Return Nothing
            For Each parte In ruta.Split("."c)
                If o Is Nothing Then Return Nothing
                Dim pd = TypeDescriptor.GetProperties(o).Find(parte, True)
                If pd Is Nothing Then Return Nothing
                o = pd.GetValue(o)
            Next
            Return o
        End Function

        ''' <summary>Escribe un campo de una fila convirtiendo el valor al tipo de la propiedad.</summary>
        Sub EscribeCampo(fila As Object, ruta As String, valor As Object)
            If fila Is Nothing OrElse String.IsNullOrEmpty(ruta) Then Exit Sub
            Dim partes = ruta.Split("."c)
            Dim o = fila
            For i = 0 To partes.Length - 2
                o = LeeCampo(o, partes(i))
                If o Is Nothing Then Exit Sub
            Next
            Dim pd = TypeDescriptor.GetProperties(o).Find(partes.Last, True)
            If pd Is Nothing OrElse pd.IsReadOnly Then Exit Sub
            pd.SetValue(o, Convierte(valor, pd.PropertyType))
        End Sub

        Function Convierte(valor As Object, tipo As Type) As Object
            Dim subyacente = If(Nullable.GetUnderlyingType(tipo), tipo)
            If valor Is Nothing OrElse valor Is DBNull.Value OrElse (TypeOf valor Is String AndAlso CStr(valor) = "" AndAlso subyacente IsNot GetType(String)) Then
                Return If(tipo.IsValueType AndAlso Nullable.GetUnderlyingType(tipo) Is Nothing, Activator.CreateInstance(tipo), Nothing)
            End If
            If subyacente.IsInstanceOfType(valor) Then Return valor
            If subyacente.IsEnum Then Return [Enum].Parse(subyacente, valor.ToString)
            Return System.Convert.ChangeType(valor, subyacente, Globalization.CultureInfo.CurrentCulture)
        End Function

    End Module

End Namespace
