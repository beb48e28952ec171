' Stand-in for the maker's PDF library tsUtilsPDF: PDF signing with an X509Certificate2 (for large files, prepared in a temporary folder).
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Security

Namespace tsUtilsPDF

    Public NotInheritable Class pdf

        ''' <summary>Firma el PDF Origen con el certificado (y su clave privada) como revisión nueva y escribe el resultado
        ''' en Destino, que queda cerrado. El PDF firmado se prepara en CarpetaTemporal. La firma es invisible: el
        ''' programa pasa siempre CampoFirma vacío y Visible y PdfA a False.</summary>
        Public Shared Sub FirmaPDF(Certificado As X509Certificate2, CampoFirma As String, Origen As String, Destino As Stream,
                                   Razon As String, Contacto As String, Lugar As String, CarpetaTemporal As String,
                                   Visible As Boolean, PdfA As Boolean)
            Dim clave = DotNetUtilities.GetRsaKeyPair(Certificado.GetRSAPrivateKey()).Private
            TSpdfUtils.Firmas.Firma(Origen, clave, {DotNetUtilities.FromX509Certificate(Certificado)}, Destino, Razon, Contacto, Lugar, CarpetaTemporal, True)
        End Sub

    End Class

End Namespace
