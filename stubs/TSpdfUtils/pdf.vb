' Stand-in for the maker's PDF library TSpdfUtils: PDF forms, merging, properties, pages and rotation (through iTextSharp.LGPLv2.Core).
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace TSpdfUtils

    Public NotInheritable Class pdf

        ''' <summary>Rellena los campos del formulario de la plantilla con los valores de Campos (clave = nombre
        ''' del campo; las claves sin campo se ignoran). Con Aplanar los campos pasan a ser texto fijo de la página.</summary>
        Public Shared Function RellenaFormularioPDF(Plantilla As Byte(), Campos As Hashtable, Aplanar As Boolean) As Byte()
            Using ms As New MemoryStream
                Dim st As New PdfStamper(New PdfReader(Plantilla), ms)
                For Each c As DictionaryEntry In Campos
                    st.AcroFields.SetField(CStr(c.Key), Convert.ToString(c.Value))
                Next
                st.FormFlattening = Aplanar
                st.Close()
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>Une las páginas de los Ficheros, en su orden, en Destino (el programa lo sobrescribe siempre y no da título).</summary>
        Public Shared Sub UnePdfs(Ficheros As String(), Destino As String, Sobrescribir As Boolean, Comprimir As Boolean,
                                  Optional Titulo As String = Nothing, Optional CompruebaFicheros As Boolean = False)
            If CompruebaFicheros Then
                For Each f In Ficheros
                    If Not File.Exists(f) Then Throw New FileNotFoundException("No existe el PDF a unir: " & f, f)
                Next
            End If
            Dim doc As New Document()
            Using fs As New FileStream(Destino, FileMode.Create)
                Dim copia As New PdfCopy(doc, fs)
                If Comprimir Then copia.SetFullCompression()
                doc.Open()
                For Each f In Ficheros
                    Dim r As New PdfReader(f)
                    For p = 1 To r.NumberOfPages
                        copia.AddPage(copia.GetImportedPage(r, p))
                    Next
                    copia.FreeReader(r)
                    r.Close()
                Next
                doc.Close()
            End Using
        End Sub

        ''' <summary>Añade al diccionario de información del PDF las propiedades (nombre, valor) dadas.</summary>
        Public Shared Sub AñadePropiedadesAPdf(Fichero As String, Propiedades As Hashtable)
            Dim r As New PdfReader(File.ReadAllBytes(Fichero))
            Dim info = r.Info
            For Each p As DictionaryEntry In Propiedades
                info(CStr(p.Key)) = Convert.ToString(p.Value)
            Next
            Using fs As New FileStream(Fichero, FileMode.Create)
                Dim st As New PdfStamper(r, fs) With {.MoreInfo = info}
                st.Close()
            End Using
        End Sub

        Public Shared Function ObtieneNumeroPaginasPDF(Fichero As String) As Integer
            Dim r As New PdfReader(Fichero)
            Try
                Return r.NumberOfPages
            Finally
                r.Close()
            End Try
        End Function

        ''' <summary>Escribe en Destino el PDF Origen con todas sus páginas giradas Grados (múltiplo de 90) en sentido horario.</summary>
        Public Shared Sub RotarPdf(Origen As String, Destino As String, Grados As Integer)
            Dim r As New PdfReader(Origen)
            For p = 1 To r.NumberOfPages
                r.GetPageN(p).Put(PdfName.Rotate, New PdfNumber((r.GetPageRotation(p) + Grados) Mod 360))
            Next
            Using fs As New FileStream(Destino, FileMode.Create)
                Call New PdfStamper(r, fs).Close()
            End Using
            r.Close()
        End Sub

    End Class

End Namespace
