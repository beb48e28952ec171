' Stand-in for the PKI library PKIcoas: TSException, the library's exception with a dotted code, and its search through inner exceptions.
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace PKICOAS

    ''' <summary>Exception with a code such as "PROCESO_CANCELADO.ESTABLECIENDO_RUTA_DATOS", tested with Es.</summary>
    Public Class TSException
        Inherits Exception

        Public Enum ModoBusquedaEnum
            ''' <summary>"A.*" and "A" match the code A and its subcodes A.x.</summary>
            Codigo = 0
            ''' <summary>The code exactly as written.</summary>
            Exacto = 1
            ''' <summary>A regular expression over the whole code.</summary>
            ExpresionRegular = 2
        End Enum

        Public ReadOnly Property Codigo As String

        Public Sub New(Mensaje As String, Codigo As String, Optional Interna As Exception = Nothing)
            MyBase.New(Mensaje, Interna)
            Me.Codigo = Codigo
        End Sub

        ''' <summary>Detalle, when given, is added to the message.</summary>
        Public Sub New(Mensaje As String, Interna As Exception, Codigo As String, Optional Detalle As String = Nothing)
            MyBase.New(If(Detalle Is Nothing, Mensaje, Mensaje & " " & Detalle), Interna)
            Me.Codigo = Codigo
        End Sub

        ''' <summary>True when this exception or one inside it has a code matching Patron.</summary>
        Public Function Es(Patron As String) As Boolean
            Return Es(Me, Patron)
        End Function

        ''' <summary>True when ex or any of its inner exceptions is a TSException whose code matches Patron.</summary>
        Public Shared Function Es(ex As Exception, Patron As String, Optional Modo As ModoBusquedaEnum = ModoBusquedaEnum.Codigo) As Boolean
            Do While ex IsNot Nothing
                Dim ts = TryCast(ex, TSException)
                If ts IsNot Nothing AndAlso ts.Codigo IsNot Nothing AndAlso Coincide(ts.Codigo, Patron, Modo) Then Return True
                ex = ex.InnerException
            Loop
            Return False
        End Function

        Private Shared Function Coincide(c As String, Patron As String, Modo As ModoBusquedaEnum) As Boolean
            Select Case Modo
                Case ModoBusquedaEnum.Exacto
                    Return c = Patron
                Case ModoBusquedaEnum.ExpresionRegular
                    Return Regex.IsMatch(c, "^(?:" & Patron & ")$")
                Case Else
                    Dim raiz = If(Patron.EndsWith(".*"), Patron.Substring(0, Patron.Length - 2), Patron)
                    Return c = raiz OrElse c.StartsWith(raiz & ".")
            End Select
        End Function

    End Class

    Public Module ExtensionesTSException

        ''' <summary>ex.Es(patron) on any exception: TSException.Es(ex, patron).</summary>
        <Extension()>
        Public Function Es(ex As Exception, Patron As String) As Boolean
            Return TSException.Es(ex, Patron)
        End Function

    End Module

End Namespace
