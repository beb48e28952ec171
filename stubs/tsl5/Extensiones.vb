' Stand-in for the maker's utility library tsl5: its extension methods (namespace tsl5.Extensiones) and its date-format enum (tsl5.FormatoFechasEnum).
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace tsl5

    ''' <summary>How FechaEnCastellano writes a date.</summary>
    Public Enum FormatoFechasEnum
        ''' <summary>Day and year in figures, month in words: "5 de marzo de 2024".</summary>
        LetrasYNumeros
    End Enum

End Namespace

Namespace tsl5.Extensiones

    Public Module StringExtensions

        ''' <summary>The text, or "" when it is Nothing.</summary>
        <Extension>
        Public Function NothingAVacio(Texto As String) As String
            Return If(Texto, "")
        End Function

        ''' <summary>The text cut to its first Longitud characters.</summary>
        <Extension>
        Public Function Acortar(Texto As String, Longitud As Integer) As String
            If Texto Is Nothing OrElse Texto.Length <= Longitud Then Return Texto
            Return Texto.Substring(0, Longitud)
        End Function

    End Module

    Public Module DateTimeExtensions

        ''' <summary>The Spanish name of the date's month, in lower case ("marzo").</summary>
        <Extension>
        Public Function MesCastellano(Fecha As Date) As String
            Return CultureInfo.GetCultureInfo("es-ES").DateTimeFormat.GetMonthName(Fecha.Month)
        End Function

        ''' <summary>The date written in Spanish in the given format.</summary>
        <Extension>
        Public Function FechaEnCastellano(Fecha As Date, Formato As FormatoFechasEnum) As String
            Select Case Formato
                Case FormatoFechasEnum.LetrasYNumeros
                    Return Fecha.Day & " de " & Fecha.MesCastellano & " de " & Fecha.Year
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(Formato))
            End Select
        End Function

    End Module

    Public Module DynamicQueryable

        ''' <summary>The sum of the named member over the query's elements; empty values count as 0.</summary>
        <Extension>
        Public Function Suma(Origen As IQueryable, Campo As String) As Double
            Dim Propiedad = Origen.ElementType.GetProperty(Campo)
            Dim Total As Double = 0
            For Each Elemento In Origen
                Dim Valor = Propiedad.GetValue(Elemento)
                If Valor IsNot Nothing Then Total += Convert.ToDouble(Valor)
            Next
            Return Total
        End Function

    End Module

End Namespace
