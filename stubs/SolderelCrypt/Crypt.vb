' Stand-in for the PKI library SolderelCrypt: Crypt, a member's certificate and private key as PKCS#12 (PFX) bytes.
Imports PKICOAS

Namespace SolderelCrypt

    Public Class Crypt

        ''' <summary>
        ''' The certificate, its chain and its private key as PFX bytes protected by Password. The key's own
        ''' password comes from the cache or is asked with the text TextoAntes &amp; Titulo &amp; TextoDespues.
        ''' </summary>
        Public Shared Function DatosCertAPFXBin(DC As PKI_SOLDEREL.DatosCertificado, TextoAntes As String,
                                                TextoDespues As String, Password As String) As Byte()
            Return DC.ExportarPFX(TextoAntes, TextoDespues, Password)
        End Function

    End Class

End Namespace
