Imports bdCOASVD
Imports FluentFTP
Imports tsl5.crypt


Partial Public Class Comun

    ''' <summary>
    ''' Shared state: ConfiguraAsyncFluentFTP and ConfiguraFluentFTP look up the member whose NIF
    ''' matches it, so it must be set before either is called, or First finds no row and throws.
    ''' </summary>
    Friend Shared NIFColegiado As String

    ''' <summary>
    ''' Builds an unconnected AsyncFtpClient from settings read from the Colegiados and
    ''' Enumeraciones tables. Apart from the client type and the certificate handler it attaches, it
    ''' matches ConfiguraFluentFTP, so a change to one usually belongs in both.
    ''' </summary>
    Friend Shared Function ConfiguraAsyncFluentFTP() As AsyncFtpClient

        Try

            ' The context is opened on the bdSOLDEREL database and only read here.
            Dim cnx As COASVDEntities = Utilidades.NuevaConexion(Utilidades.bdSOLDEREL, False)

            ' Recuperamos la conexión con el servicio FTP 
            Dim col = (From x In cnx.Colegiados
                      Where x.NIF = NIFColegiado).First

            ' Each setting is one Enumeraciones row found by Codigo. First throws when a code has
            ' no row, and the catch below rewraps that.
            Dim puerto = (From x In cnx.Enumeraciones
                         Where x.Codigo = "FTPCOLEGIADOS.PUERTO").First.ValorNumerico1

            ' The port is stored in a numeric column and parsed to Integer for the client
            ' constructor.
            Dim puertoFTP As Integer = Integer.Parse(puerto)
            Dim servidorFTP As String = (From x In cnx.Enumeraciones
                                        Where x.Codigo = "FTPCOLEGIADOS.SERVIDOR").First.ValorAlfabetico1

            Dim pasivo = (From x In cnx.Enumeraciones
                          Where x.Codigo = "FTPCOLEGIADOS.PASIVO").First.ValorNumerico1

            ' The setting has three states: a null value gives Nothing, 1 gives True, and any
            ' other number gives False.
            Dim modoPasivo As Boolean?
            If pasivo Is Nothing Then
                modoPasivo = Nothing
            Else
                modoPasivo = (pasivo = 1)
            End If

            ' The member's NIF is the user name and also feeds the password hash.
            Dim usuario As String = col.NIF
            Dim pass As String = SHA1("GarsaNor." & col.NIF)
            Dim ftpClient = New AsyncFtpClient(servidorFTP, usuario, pass, puertoFTP)

            ' Configuramos el protocolo de seguridad
            Dim sseguridad = (From x In cnx.Enumeraciones
                          Where x.Codigo = "FTPCOLEGIADOS.SEGURIDAD").First.ValorAlfabetico1
            ' The four recognised values all allow TLS, TLS 1.1 and TLS 1.2. Only IMPLICITO uses
            ' implicit mode; the other three set the same explicit configuration. Any other value,
            ' or Nothing, leaves the client's default encryption settings.
            Select Case sseguridad
                Case "IMPLICITO"
                    ftpClient.Config.EncryptionMode = FtpEncryptionMode.Implicit
                    ftpClient.Config.SslProtocols = Security.Authentication.SslProtocols.Tls Or
                                                Security.Authentication.SslProtocols.Tls11 Or
                                                Security.Authentication.SslProtocols.Tls12
                Case "EXPLICITO"
                    ftpClient.Config.EncryptionMode = FtpEncryptionMode.Explicit
                    ftpClient.Config.SslProtocols = Security.Authentication.SslProtocols.Tls Or
                                        Security.Authentication.SslProtocols.Tls11 Or
                                        Security.Authentication.SslProtocols.Tls12
                Case "EXPLICITOSOLOCONTROL"
                    ftpClient.Config.EncryptionMode = FtpEncryptionMode.Explicit
                    ftpClient.Config.SslProtocols = Security.Authentication.SslProtocols.Tls Or
                                        Security.Authentication.SslProtocols.Tls11 Or
                                        Security.Authentication.SslProtocols.Tls12
                Case "EXPLICITOCONTROLOPCIONAL"
                    ftpClient.Config.EncryptionMode = FtpEncryptionMode.Explicit
                    ftpClient.Config.SslProtocols = Security.Authentication.SslProtocols.Tls Or
                                        Security.Authentication.SslProtocols.Tls11 Or
                                        Security.Authentication.SslProtocols.Tls12
            End Select


            ' Configuaramos si vamos a trabajar en Pasivo
            If modoPasivo Then ftpClient.Config.DataConnectionType = FtpDataConnectionType.PASVEX


            ' Without a handler the client would apply its own certificate decision; here
            ' ValidarCertificadoAsync decides.
            AddHandler ftpClient.ValidateCertificate, AddressOf ValidarCertificadoAsync

            ' 524288 bytes is 512 KiB per transfer chunk.
            ftpClient.Config.TransferChunkSize = 524288   ' Máxima velocidad de transferencia 

            ' The client keeps only copied values, so the context can be closed before returning.
            cnx.Dispose()
            Return ftpClient

        Catch ex As Exception
            ' Callers receive a plain Exception with the same message; the original error, such as
            ' a missing row, is kept as InnerException.
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Synchronous twin of ConfiguraAsyncFluentFTP, returning a FtpClient with ValidarCertificado
    ''' attached.
    ''' </summary>
    Friend Shared Function ConfiguraFluentFTP() As FtpClient

        Try

            Dim cnx As COASVDEntities = Utilidades.NuevaConexion(Utilidades.bdSOLDEREL, False)

            ' Recuperamos la conexión con el servicio FTP 
            Dim col = (From x In cnx.Colegiados
                      Where x.NIF = NIFColegiado).First

            Dim puerto = (From x In cnx.Enumeraciones
                         Where x.Codigo = "FTPCOLEGIADOS.PUERTO").First.ValorNumerico1

            Dim puertoFTP As Integer = Integer.Parse(puerto)
            Dim servidorFTP As String = (From x In cnx.Enumeraciones
                                        Where x.Codigo = "FTPCOLEGIADOS.SERVIDOR").First.ValorAlfabetico1

            Dim pasivo = (From x In cnx.Enumeraciones
                          Where x.Codigo = "FTPCOLEGIADOS.PASIVO").First.ValorNumerico1

            ' In VB, "If modoPasivo" takes the False branch when the value is Nothing. So only a
            ' stored 1 switches the data connection to PASVEX; 0 or null keeps the client default.
            Dim modoPasivo As Boolean?
            If pasivo Is Nothing Then
                modoPasivo = Nothing
            Else
                modoPasivo = (pasivo = 1)
            End If

            Dim usuario As String = col.NIF
            Dim pass As String = SHA1("GarsaNor." & col.NIF)
            Dim ftpClient = New FtpClient(servidorFTP, usuario, pass, puertoFTP)


            ' Configuramos el protocolo de seguridad
            Dim sseguridad = (From x In cnx.Enumeraciones
                          Where x.Codigo = "FTPCOLEGIADOS.SEGURIDAD").First.ValorAlfabetico1
            ' For example, "EXPLICITO" sets explicit mode with the three TLS versions, while
            ' "NINGUNO" matches no case and changes nothing.
            Select Case sseguridad

                Case "IMPLICITO"
                    ftpClient.Config.EncryptionMode = FtpEncryptionMode.Implicit
                    ftpClient.Config.SslProtocols = Security.Authentication.SslProtocols.Tls Or
                                                Security.Authentication.SslProtocols.Tls11 Or
                                                Security.Authentication.SslProtocols.Tls12

                Case "EXPLICITO"
                    ftpClient.Config.EncryptionMode = FtpEncryptionMode.Explicit
                    ftpClient.Config.SslProtocols = Security.Authentication.SslProtocols.Tls Or
                                        Security.Authentication.SslProtocols.Tls11 Or
                                        Security.Authentication.SslProtocols.Tls12

                Case "EXPLICITOSOLOCONTROL"
                    ftpClient.Config.EncryptionMode = FtpEncryptionMode.Explicit
                    ftpClient.Config.SslProtocols = Security.Authentication.SslProtocols.Tls Or
                                        Security.Authentication.SslProtocols.Tls11 Or
                                        Security.Authentication.SslProtocols.Tls12

                Case "EXPLICITOCONTROLOPCIONAL"
                    ftpClient.Config.EncryptionMode = FtpEncryptionMode.Explicit
                    ftpClient.Config.SslProtocols = Security.Authentication.SslProtocols.Tls Or
                                        Security.Authentication.SslProtocols.Tls11 Or
                                        Security.Authentication.SslProtocols.Tls12

            End Select


            ' Configuaramos si vamos a trabajar en Pasivo
            If modoPasivo Then ftpClient.Config.DataConnectionType = FtpDataConnectionType.PASVEX


            ' The sync client raises this event with a FtpClient sender, so it needs its own
            ' handler signature.
            AddHandler ftpClient.ValidateCertificate, AddressOf ValidarCertificado

            ftpClient.Config.TransferChunkSize = 524288   ' Máxima velocidad de transferencia 

            cnx.Dispose()
            Return ftpClient

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    ' Solo aceptamos el certificado si no presenta errores de validación
    Private Shared Sub ValidarCertificado(control As FtpClient, e As FtpSslValidationEventArgs)
        ' A certificate is accepted only when the validation reports no policy errors. For
        ' example, a name mismatch or an untrusted chain sets a flag, Accept stays False and the
        ' connection fails.
        e.Accept = (e.PolicyErrors = Net.Security.SslPolicyErrors.None)
    End Sub

    Private Shared Sub ValidarCertificadoAsync(control As AsyncFtpClient, e As FtpSslValidationEventArgs)
        ' Same rule as ValidarCertificado, for the AsyncFtpClient sender type.
        e.Accept = (e.PolicyErrors = Net.Security.SslPolicyErrors.None)
    End Sub


End Class
