' Stand-in for the maker's PDF library TSpdf: the PDF/A conformance error.
Namespace TSpdf.Pdfa.Exceptions

    ''' <summary>Se lanza cuando un PDF no cumple PDF/A (p. ej. tiene fuentes sin incrustar).</summary>
    Public Class PdfAConformanceException
        Inherits Exception

        Public Sub New(mensaje As String)
            MyBase.New(mensaje)
        End Sub
    End Class

End Namespace
