' Stand-in for the maker's PDF library TSpdfUtils: PDF signing with a PFX (PKCS#7 detached, through iTextSharp.LGPLv2.Core).
Imports System.IO
Imports iTextSharp.text.pdf
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.X509

Namespace TSpdfUtils

    Public NotInheritable Class Firmas

        ''' <summary>Firma el PDF Origen con la primera clave del PFX y escribe el resultado en Destino, que queda cerrado.
        ''' Añadir firma como revisión nueva (las firmas anteriores siguen valiendo). La firma es invisible y sencilla:
        ''' el programa pasa siempre AliasClave y CampoFirma vacíos y Visible, Certificar y PdfA a False.</summary>
        Public Shared Sub FirmaPDF(Pfx As Stream, Contraseña As String, AliasClave As String, Origen As String, Destino As Stream,
                                   Razon As String, Contacto As String, Lugar As String, Visible As Boolean, Añadir As Boolean,
                                   CampoFirma As String, Certificar As Boolean, PdfA As Boolean)
            Dim almacen = New Pkcs12StoreBuilder().Build()
            almacen.Load(Pfx, If(Contraseña, "").ToCharArray())
            AliasClave = almacen.Aliases.First(Function(a) almacen.IsKeyEntry(a))
            Dim cadena = almacen.GetCertificateChain(AliasClave).Select(Function(c) c.Certificate).ToArray()
            Firma(Origen, almacen.GetKey(AliasClave).Key, cadena, Destino, Razon, Contacto, Lugar, Nothing, Añadir)
        End Sub

        ''' <summary>Firma común de FirmaPDF y de tsUtilsPDF.pdf.FirmaPDF.</summary>
        Friend Shared Sub Firma(Origen As String, Clave As ICipherParameters, Cadena As X509Certificate(), Destino As Stream,
                                Razon As String, Contacto As String, Lugar As String, Temporal As String, Añadir As Boolean)
            Dim r As New PdfReader(Origen)
            ' Con Temporal el PDF firmado se escribe primero en un fichero de esa carpeta y pasa entero a Destino al final.
            Dim salida As Stream = Destino
            If Temporal <> "" Then salida = New FileStream(Path.Combine(Directory.CreateDirectory(Temporal).FullName, Path.GetRandomFileName()),
                                                           FileMode.Create, FileAccess.ReadWrite, FileShare.None, 65536, FileOptions.DeleteOnClose)
            Dim st = PdfStamper.CreateSignature(r, salida, ControlChars.NullChar, Nothing, Añadir)
            Dim ap = st.SignatureAppearance
            ap.SetCrypto(Nothing, Cadena, Nothing, Nothing)
            ap.Reason = Razon : ap.Contact = Contacto : ap.Location = Lugar
            ap.CryptoDictionary = New PdfSignature(PdfName.AdobePpklite, PdfName.AdbePkcs7Detached) With {
                .Reason = Razon, .Contact = Contacto, .Location = Lugar, .Date = New PdfDate(ap.SignDate)}
            ' Hueco para /Contents: la firma PKCS#7 (con la cadena de certificados) escrita en hexadecimal.
            Dim tamaño = 8192 + Cadena.Sum(Function(c) c.GetEncoded().Length)
            Dim excluidos As New System.util.NullValueDictionary(Of PdfName, Integer)
            excluidos(PdfName.Contents) = tamaño * 2 + 2
            ap.PreClose(excluidos)
            Dim pk As New PdfPkcs7(Clave, Cadena, Nothing, "SHA256", False)
            Dim buf(8191) As Byte, n As Integer, rango = ap.RangeStream
            Do
                n = rango.Read(buf, 0, buf.Length)
                If n > 0 Then pk.Update(buf, 0, n)
            Loop While n > 0
            Dim contenido(tamaño - 1) As Byte, firmado = pk.GetEncodedPkcs7()
            Array.Copy(firmado, contenido, firmado.Length)
            Dim cierre As New PdfDictionary()
            cierre.Put(PdfName.Contents, New PdfString(contenido).SetHexWriting(True))
            ap.Close(cierre)
            r.Close()
            If salida IsNot Destino Then
                salida.Position = 0
                salida.CopyTo(Destino)
                salida.Close()
            End If
            Destino.Close()
        End Sub

    End Class

End Namespace
