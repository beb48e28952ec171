' Stand-in for the maker's utility library tsl5: its general helpers (namespace tsl5.Utilidades): messages, folders, files, XML serialisation, NIF letters.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Namespace tsl5.Utilidades

    Public Module UtilidadesGenerales

        ''' <summary>The message of the exception followed by those of its inner exceptions, one a line.</summary>
        Public Function ObtieneMensajeExcepcionCompleto(ex As Exception) As String
            Dim Mensaje As String = ex.Message
            Dim Interna As Exception = ex.InnerException
            While Interna IsNot Nothing
                Mensaje &= vbCrLf & Interna.Message
                Interna = Interna.InnerException
            End While
            Return Mensaje
        End Function

        ''' <summary>Creates the folder and every missing folder above it.</summary>
        Public Sub CreaEstructuraDirectorio(Ruta As String)
            Directory.CreateDirectory(Ruta)
        End Sub

        ''' <summary>The object as XML text.</summary>
        Public Function Serializar(Objeto As Object) As String
            Using sw As New StringWriter
                Dim xs As New XmlSerializer(Objeto.GetType)
                xs.Serialize(sw, Objeto)
                Return sw.ToString
            End Using
        End Function

        ''' <summary>Writes the object as XML to the file, replacing it; Indentar lays out one element a line.</summary>
        Public Sub Serializar(Objeto As Object, Fichero As String, Indentar As Boolean)
            Using xw As XmlWriter = XmlWriter.Create(Fichero, New XmlWriterSettings With {.Indent = Indentar})
                Dim xs As New XmlSerializer(Objeto.GetType)
                xs.Serialize(xw, Objeto)
            End Using
        End Sub

        ''' <summary>The object of the given type that the XML text holds.</summary>
        Public Function deserializar(Texto As String, Tipo As Type) As Object
            Using sr As New StringReader(Texto)
                Return New XmlSerializer(Tipo).Deserialize(sr)
            End Using
        End Function

        ''' <summary>The object of the given type that the XML file holds.</summary>
        Public Function DeserializaFichero(Fichero As String, Tipo As Type) As Object
            Using fs As New FileStream(Fichero, FileMode.Open, FileAccess.Read)
                Return New XmlSerializer(Tipo).Deserialize(fs)
            End Using
        End Function

        ''' <summary>A path in the folder, with the extension, whose name no file there has yet. The file is not created.</summary>
        Public Function ObtieneFicheroAleatorio(Directorio As String, Extension As String) As String
            Dim Fichero As String
            Do
                Fichero = Path.Combine(Directorio, Path.GetFileNameWithoutExtension(Path.GetRandomFileName) & "." & Extension.TrimStart("."c))
            Loop While File.Exists(Fichero)
            Return Fichero
        End Function

        ''' <summary>Creates a new empty folder in the system temporary folder and returns it, without a trailing "\".</summary>
        Public Function ObtieneDirectorioAleatorio() As String
            Dim Directorio As String
            Do
                Directorio = Path.Combine(Path.GetTempPath, Path.GetFileNameWithoutExtension(Path.GetRandomFileName))
            Loop While Directory.Exists(Directorio) OrElse File.Exists(Directorio)
            Directory.CreateDirectory(Directorio)
            Return Directorio
        End Function

        ''' <summary>Writes the bytes to the file: appended when Añadir, else replacing it.</summary>
        Public Sub ByteArrayAFichero(Datos As Byte(), Fichero As String, Añadir As Boolean)
            Using fs As New FileStream(Fichero, If(Añadir, FileMode.Append, FileMode.Create), FileAccess.Write)
                fs.Write(Datos, 0, Datos.Length)
            End Using
        End Sub

        ''' <summary>
        ''' The Spanish tax id in upper case with its control character set right: the letter of a
        ''' NIF (8 digits) or NIE (X/Y/Z + 7 digits), or the control digit/letter of a CIF (letter +
        ''' 7 digits). A missing control character is added, a wrong one replaced. A text of no such
        ''' shape comes back in upper case as it is.
        ''' </summary>
        Public Function CalculoLetraCif(Cif As Object) As String
            Dim c As String = CStr(Cif).Trim.ToUpper
            If c.Length < 8 Then Return c
            Dim Cuerpo As String = If(c.Length > 8, c.Substring(0, 8), c)
            If Char.IsDigit(Cuerpo(0)) OrElse "XYZ".Contains(Cuerpo(0)) Then
                Dim Numero As String = If(Char.IsDigit(Cuerpo(0)), Cuerpo, "XYZ".IndexOf(Cuerpo(0)).ToString & Cuerpo.Substring(1))
                If Not Numero.All(Function(x) Char.IsDigit(x)) Then Return c
                Return Cuerpo & "TRWAGMYFPDXBNJZSQVHLCKE"(CInt(CLng(Numero) Mod 23))
            End If
            Dim Digitos As String = Cuerpo.Substring(1)
            If Not Char.IsLetter(Cuerpo(0)) OrElse Not Digitos.All(Function(x) Char.IsDigit(x)) Then Return c
            Dim Suma As Integer = 0
            For i As Integer = 0 To 6
                Dim d As Integer = AscW(Digitos(i)) - 48
                ' Digits in odd places (1st, 3rd...) count doubled, adding the two figures.
                Suma += If(i Mod 2 = 0, (d * 2) \ 10 + (d * 2) Mod 10, d)
            Next
            Dim Control As Integer = (10 - Suma Mod 10) Mod 10
            ' Bodies that are not companies (K, P, Q, R, S, N, W) end in a letter, the rest in a digit.
            Return Cuerpo & If("KPQRSNW".Contains(Cuerpo(0)), "JABCDEFGHI"(Control).ToString, Control.ToString)
        End Function

    End Module

End Namespace
