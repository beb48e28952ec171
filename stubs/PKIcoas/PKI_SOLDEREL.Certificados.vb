' Stand-in for the PKI library PKIcoas: the certificates of PKI_SOLDEREL (key containers, import and export, validation against roots and CRLs, issuing).
Imports System.IO
Imports System.Security.Cryptography
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports X509Certificate2 = System.Security.Cryptography.X509Certificates.X509Certificate2
Imports X509KeyStorageFlags = System.Security.Cryptography.X509Certificates.X509KeyStorageFlags

Namespace PKICOAS

    Partial Public Class PKI_SOLDEREL

        Private Const MagiaContenedor As String = "PKICONT1"
        Private Const MagiaGeneral As String = "PKIFGEN1"
        ' Private extension of the certificates that carries their PoliticasCertEnum flags.
        Private Shared ReadOnly OidPoliticas As New DerObjectIdentifier("2.25.188017947805193647223918955240628079994")

        ''' <summary>A key container (certificadosrelacionados.Contenedor, CERTS\*.bin) as a DatosCertificado.</summary>
        Public Shared Function ContenedorClavesBinAdatosCertificado(Contenedor As Byte()) As DatosCertificado
            Return DatosCertificado.Desde(PKI_SOLDEREL.Contenedor.Leer(Contenedor))
        End Function

        ''' <summary>
        ''' Key container: certificate (DER, empty until issued), its issuers' chain, public key (SubjectPublicKeyInfo)
        ''' and private key (PKCS#8, AES-256 with a PBKDF2 key from the password; a 16-byte salt in front; empty in public copies).
        ''' </summary>
        Friend Class Contenedor
            Friend Certificado As X509Certificate
            Friend Cadena As New List(Of X509Certificate)
            Friend ClavePublica As Byte()
            Friend ClaveCifrada As Byte() = Vacio

            Friend Shared Function Leer(Datos As Byte()) As Contenedor
                Dim br = Abrir(New MemoryStream(Datos), MagiaContenedor)
                Dim c As New Contenedor, cert = LeerBytes(br)
                If cert.Length > 0 Then c.Certificado = New X509CertificateParser().ReadCertificate(cert)
                For i = 1 To br.ReadInt32()
                    c.Cadena.Add(New X509CertificateParser().ReadCertificate(LeerBytes(br)))
                Next
                c.ClavePublica = LeerBytes(br)
                c.ClaveCifrada = LeerBytes(br)
                Return c
            End Function

            Friend Function Bytes(Optional ConClave As Boolean = True) As Byte()
                Return EnMemoria(MagiaContenedor, Sub(bw)
                                                      EscribirBytes(bw, If(Certificado Is Nothing, Vacio, Certificado.GetEncoded()))
                                                      bw.Write(Cadena.Count)
                                                      Cadena.ForEach(Sub(x) EscribirBytes(bw, x.GetEncoded()))
                                                      EscribirBytes(bw, ClavePublica)
                                                      EscribirBytes(bw, If(ConClave, ClaveCifrada, Vacio))
                                                  End Sub)
            End Function

            ''' <summary>Identifies the key pair (password cache).</summary>
            Friend Function Id() As String
                Return Hex(SHA1.Create().ComputeHash(ClavePublica))
            End Function

            ''' <summary>CERT_ID: SHA-1 of the certificate, upper-case hex.</summary>
            Friend Function IdCertificado() As String
                Return If(Certificado Is Nothing, "", Hex(SHA1.Create().ComputeHash(Certificado.GetEncoded())))
            End Function

            Friend Sub Proteger(Clave As AsymmetricKeyParameter, Contraseña As String)
                Dim sal = Aleatorio(16)
                ClaveCifrada = sal.Concat(Cifrar(PrivateKeyInfoFactory.CreatePrivateKeyInfo(Clave).GetEncoded(), Derivar(Contraseña, sal), True)).ToArray()
            End Sub

            Friend Function Clave(Contraseña As String) As AsymmetricKeyParameter
                Try
                    Dim k = CType(PrivateKeyFactory.CreateKey(Cifrar(ClaveCifrada.Skip(16).ToArray(), Derivar(Contraseña, ClaveCifrada.Take(16).ToArray()), False)), RsaKeyParameters)
                    If k.Modulus.Equals(CType(PublicKeyFactory.CreateKey(ClavePublica), RsaKeyParameters).Modulus) Then Return k
                Catch ex As Exception
                End Try
                Throw New TSException("La contraseña del certificado no es correcta", "ERROR_COMUN.CONTRASEÑA_INCORRECTA")
            End Function

            Private Shared Function Derivar(Contraseña As String, Sal As Byte()) As Byte()
                Return New Rfc2898DeriveBytes(Contraseña, Sal, 10000).GetBytes(32)
            End Function
        End Class

        ''' <summary>A certificate: its fields, and its key container in ContenedorClavesBin (with or without the private key).</summary>
        Public Class DatosCertificado
            Public CertIDhex As String
            Public DocIdentidad As String
            Public NumPersonal As String
            Public TipoContenido As String
            Public Titulo As String
            Public ValidoDesde As Date
            Public ValidoHasta As Date
            Public ContenedorClavesBin As Byte()

            Friend Shared Function Desde(c As Contenedor) As DatosCertificado
                Dim dc As New DatosCertificado
                dc.Cargar(c)
                Return dc
            End Function

            ''' <summary>Takes the container and, once issued, the fields from its certificate (CN = Titulo, OU = TipoContenido).</summary>
            Private Sub Cargar(c As Contenedor)
                ContenedorClavesBin = c.Bytes()
                If c.Certificado Is Nothing Then Return
                Titulo = c.Certificado.SubjectDN.GetValueList(X509Name.CN).FirstOrDefault()
                TipoContenido = c.Certificado.SubjectDN.GetValueList(X509Name.OU).FirstOrDefault()
                DocIdentidad = ValorCN(Titulo, "DI")
                NumPersonal = ValorCN(Titulo, "N")
                CertIDhex = c.IdCertificado()
                ValidoDesde = c.Certificado.NotBefore.ToLocalTime()
                ValidoHasta = c.Certificado.NotAfter.ToLocalTime()
            End Sub

            Friend Function Partes() As Contenedor
                If ContenedorClavesBin Is Nothing Then Throw New TSException("No se encuentra el contenedor de claves del certificado " & Titulo, "CERTIFICADO_NO_ENCONTRADO")
                Return Contenedor.Leer(ContenedorClavesBin)
            End Function

            Private Function Emitido() As Contenedor
                Dim c = Partes()
                If c.Certificado Is Nothing Then Throw New TSException("El certificado " & Titulo & " aún no ha sido emitido", "CERTIFICADO_NO_VALIDO")
                Return c
            End Function

            ''' <summary>Opens the private key with the cached password or, in interactive mode, one asked showing Texto.</summary>
            Friend Function ClavePrivada(Optional Texto As String = Nothing) As AsymmetricKeyParameter
                Dim c = Partes()
                If c.ClaveCifrada.Length = 0 Then Throw New TSException("El certificado " & Titulo & " no tiene clave privada en este equipo", "CERTIFICADO_NO_ENCONTRADO")
                Dim pin = ContraseñaEnCache(c.Id())
                If pin Is Nothing Then
                    If Not ModoInteractivo Then Throw New TSException("La contraseña del certificado " & Titulo & " no está disponible", "CONTRASEÑA_NO_DISPONIBLE")
                    pin = SolicitarContraseña(If(Texto, "Contraseña del certificado " & Titulo))
                    If pin Is Nothing Then Throw Cancelado()
                End If
                Dim clave = c.Clave(pin)
                GuardarEnCache(c.Id(), pin)
                Return clave
            End Function

            Friend Shared Function TextoContraseña(Antes As String, Despues As String, Titulo As String) As String
                Return If(String.IsNullOrEmpty(Antes) AndAlso String.IsNullOrEmpty(Despues), Nothing, Antes & Titulo & Despues)
            End Function

            ''' <summary>Checks the certificate at DV.FechaReferencia: dates, policy, chain up to one of DV.Raices, revocation.</summary>
            Public Function EsValido(DV As DatosValidacion, ByRef Motivo As String) As Boolean
                Try
                    Motivo = MotivoNoValido(DV)
                Catch ex As Exception
                    Motivo = ex.Message
                End Try
                Return Motivo = ""
            End Function

            Private Function MotivoNoValido(DV As DatosValidacion) As String
                Dim c = Emitido()
                Dim fecha = DV.FechaReferencia.ToUniversalTime()
                If DV.FlagsPoliticasCertPermitidas <> 0 AndAlso (Politicas(c.Certificado) And DV.FlagsPoliticasCertPermitidas) = 0 Then
                    Return "El certificado " & Titulo & " no admite el uso " & DV.FlagsPoliticasCertPermitidas.ToString()
                End If
                Dim raices = Certificados(DV.Raices)
                Dim conocidos = c.Cadena.Concat(raices).ToList()
                ' The chain up to a root, each certificate in force and signed by the next one.
                Dim cadena As New List(Of X509Certificate) From {c.Certificado}
                Do
                    Dim a = cadena.Last()
                    If Not a.IsValid(fecha) Then Return "El certificado " & Nombre(a) & " no está vigente el " & DV.FechaReferencia.ToString()
                    If raices.Contains(a) Then Exit Do
                    Dim emisor = conocidos.FirstOrDefault(Function(x) x.SubjectDN.Equivalent(a.IssuerDN) AndAlso x.GetBasicConstraints() >= 0 AndAlso Prueba(Sub() a.Verify(x.GetPublicKey())))
                    If emisor Is Nothing OrElse cadena.Count > 8 Then Return "El certificado " & Nombre(a) & " no procede de una raíz de confianza"
                    cadena.Add(emisor)
                Loop
                If DV.ModoValidacion = ModoValidacionEnum.SinCRL Then Return ""
                For i = 0 To cadena.Count - 2
                    Dim m = Revocacion(cadena(i), cadena(i + 1), DV, fecha)
                    If m <> "" Then Return m
                Next
                Return ""
            End Function

            Private Shared Function Revocacion(Cert As X509Certificate, Emisor As X509Certificate, DV As DatosValidacion, Fecha As Date) As String
                Dim crl = If(DV.CRLs, New DatosCRL() {}).Where(Function(x) x IsNot Nothing).Select(Function(x) New X509CrlParser().ReadCrl(x.ContenedorCRLbin)).
                    Where(Function(l) l.IssuerDN.Equivalent(Emisor.SubjectDN) AndAlso Prueba(Sub() l.Verify(Emisor.GetPublicKey()))).
                    OrderByDescending(Function(l) l.ThisUpdate).FirstOrDefault()
                If crl Is Nothing Then Return "No hay lista de revocación de " & Nombre(Emisor)
                If crl.NextUpdate.HasValue AndAlso crl.NextUpdate.Value < Fecha Then
                    Return "La lista de revocación de " & Nombre(Emisor) & " está caducada"
                End If
                Dim e = crl.GetRevokedCertificate(Cert.SerialNumber)
                If e IsNot Nothing AndAlso e.RevocationDate <= Fecha Then Return "El certificado " & Nombre(Cert) & " está revocado desde el " & e.RevocationDate.ToLocalTime().ToString()
                Return ""
            End Function

            Private Shared Function Certificados(l As DatosCertificado()) As List(Of X509Certificate)
                Return If(l, New DatosCertificado() {}).Where(Function(x) x IsNot Nothing AndAlso x.ContenedorClavesBin IsNot Nothing).Select(Function(x) x.Emitido().Certificado).ToList()
            End Function

            Private Shared Function Politicas(Cert As X509Certificate) As PoliticasCertEnum
                Dim v = Cert.GetExtensionValue(OidPoliticas)
                If v Is Nothing Then Return 0
                Return CType(DerInteger.GetInstance(Asn1Object.FromByteArray(v.GetOctets())).IntValueExact, PoliticasCertEnum)
            End Function

            Private Shared Function Nombre(Cert As X509Certificate) As String
                Return Cert.SubjectDN.GetValueList(X509Name.CN).FirstOrDefault()
            End Function

            Private Shared Function Prueba(Comprobacion As Action) As Boolean
                Try
                    Comprobacion()
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End Function

            ''' <summary>Certificate, chain and private key as PKCS#12 protected by Password (used by SolderelCrypt).</summary>
            Friend Function ExportarPFX(TextoAntes As String, TextoDespues As String, Password As String) As Byte()
                Dim c = Emitido()
                Dim almacen = New Pkcs12StoreBuilder().Build()
                almacen.SetKeyEntry(CertIDhex, New AsymmetricKeyEntry(ClavePrivada(TextoContraseña(TextoAntes, TextoDespues, Titulo))),
                                    {c.Certificado}.Concat(c.Cadena).Select(Function(x) New X509CertificateEntry(x)).ToArray())
                Using ms As New MemoryStream
                    almacen.Save(ms, Password.ToCharArray(), New SecureRandom())
                    Return ms.ToArray()
                End Using
            End Function

            ''' <summary>The certificate with its private key, for signers that take an X509Certificate2.</summary>
            Public Function ExportarAX509Certificate2(TextoAntes As String, TextoDespues As String, Exportable As Boolean, AlmacenMaquina As Boolean) As X509Certificate2
                Dim pwd = Hex(Aleatorio(16))
                Return New X509Certificate2(ExportarPFX(TextoAntes, TextoDespues, pwd), pwd,
                    If(Exportable, X509KeyStorageFlags.Exportable, X509KeyStorageFlags.DefaultKeySet) Or
                    If(AlmacenMaquina, X509KeyStorageFlags.MachineKeySet, X509KeyStorageFlags.UserKeySet))
            End Function

            ''' <summary>
            ''' Writes the general file (.CCER): type, description, date and the key container, with the private key
            ''' (still under its password) only when IncluirClavePrivada; ComprobarContraseña asks for it first.
            ''' </summary>
            Public Sub ExportarAfichGeneral(Fichero As String, Fecha As Date, TipoExportacion As String, Descripcion As String,
                                            Prog As Progreso, IncluirClavePrivada As Boolean, ComprobarContraseña As Boolean)
                Dim c = Emitido()
                If ComprobarContraseña Then ClavePrivada()
                File.WriteAllBytes(Fichero, EnMemoria(MagiaGeneral, Sub(bw)
                                                                        Escribir(bw, TipoExportacion, Descripcion, DateToString(Fecha))
                                                                        EscribirBytes(bw, c.Bytes(IncluirClavePrivada))
                                                                    End Sub))
                If Prog IsNot Nothing Then Prog.Minimo = 0 : Prog.Maximo = 1 : Prog.Valor = 1
            End Sub

            Public Shared Function ImportarDesdeFichGeneral(Fichero As String, ByRef MensajeError As String, ByRef PIN As String,
                                                            ByRef Info As InfoFichGeneral, Optional ComprobarIntegridad As Boolean = True) As DatosCertificado
                Return ImportarDesdeFichGeneral(File.ReadAllBytes(Fichero), Fichero, MensajeError, PIN, Info, ComprobarIntegridad)
            End Function

            ''' <summary>
            ''' Reads a general file made by ExportarAfichGeneral, a bare X.509 certificate (DER or PEM), or a PKCS#12
            ''' file whose password is PIN (asked when Nothing; its key is then kept under the same password).
            ''' </summary>
            Public Shared Function ImportarDesdeFichGeneral(Datos As Byte(), NombreFichero As String, ByRef MensajeError As String, ByRef PIN As String,
                                                            ByRef Info As InfoFichGeneral, Optional ComprobarIntegridad As Boolean = True) As DatosCertificado
                MensajeError = ""
                Try
                    If EsFormato(Datos, MagiaGeneral) Then
                        Dim br = Abrir(New MemoryStream(Datos), MagiaGeneral, ComprobarIntegridad)
                        ' Type, description and date: nobody reads them back.
                        br.ReadString() : br.ReadString() : br.ReadString()
                        Info = New InfoFichGeneral
                        Return Desde(Contenedor.Leer(LeerBytes(br)))
                    End If
                    Dim cert As X509Certificate = Nothing
                    Try
                        cert = New X509CertificateParser().ReadCertificate(Datos)
                    Catch ex As Exception
                    End Try
                    If cert IsNot Nothing Then Return Desde(New Contenedor With {.Certificado = cert, .ClavePublica = PublicaDer(cert.GetPublicKey())})
                    If PIN Is Nothing Then PIN = SolicitarContraseña("Contraseña del fichero " & NombreFichero)
                    If PIN Is Nothing Then Throw Cancelado()
                    Dim almacen = New Pkcs12StoreBuilder().Build()
                    almacen.Load(New MemoryStream(Datos), PIN.ToCharArray())
                    Dim entrada = almacen.Aliases.First(Function(x) almacen.IsKeyEntry(x))
                    Dim cadena = almacen.GetCertificateChain(entrada).Select(Function(x) x.Certificate).ToList()
                    Dim c As New Contenedor With {.Certificado = cadena(0), .Cadena = cadena.Skip(1).ToList(), .ClavePublica = PublicaDer(cadena(0).GetPublicKey())}
                    c.Proteger(almacen.GetKey(entrada).Key, PIN)
                    Return Desde(c)
                Catch ex As Exception
                    MensajeError = ex.Message
                    If TypeOf ex Is TSException Then Throw
                    Throw New TSException("No se puede importar el certificado de " & NombreFichero & ": " & ex.Message, "ERROR.IMPORTAR_CERTIFICADO", ex)
                End Try
            End Function

            ''' <summary>The same certificate with its private key under a new password (the current one is asked first).</summary>
            Public Function CambiarContraseña(Fecha As Date) As DatosCertificado
                Dim c = Emitido()
                If Not c.Certificado.IsValid(Fecha.ToUniversalTime()) Then
                    Throw New TSException("El certificado " & Titulo & " no está vigente: no se puede cambiar su contraseña", "CERTIFICADO_NO_VALIDO")
                End If
                Dim clave = ClavePrivada("Contraseña actual del certificado " & Titulo)
                c.Proteger(clave, NuevaContraseña(Titulo))
                Cache.Remove(c.Id())
                Return Desde(c)
            End Function

            ''' <summary>
            ''' Starts a new certificate: a key pair under Clave (asked when empty) and the precertificate to send to the
            ''' issuer (a PKCS#10 request with CN = Titulo). The result is completed with CompletarCertificado.
            ''' </summary>
            Public Shared Function CrearPrecertificado(Titulo As String, Clave As String, ByRef Precertificado As Byte()) As DatosCertificado
                If String.IsNullOrEmpty(Clave) Then Clave = NuevaContraseña(Titulo)
                Dim g As New RsaKeyPairGenerator()
                g.Init(New RsaKeyGenerationParameters(BigInteger.ValueOf(65537), New SecureRandom(), 2048, 80))
                Dim par = g.GenerateKeyPair()
                Precertificado = New Pkcs10CertificationRequest(New Asn1SignatureFactory(Algoritmo, par.Private), NombreX509(Titulo, Nothing), par.Public, Nothing).GetEncoded()
                Dim c As New Contenedor With {.ClavePublica = PublicaDer(par.Public)}
                c.Proteger(par.Private, Clave)
                Dim dc = Desde(c)
                dc.Titulo = Titulo
                dc.DocIdentidad = ValorCN(Titulo, "DI")
                dc.NumPersonal = ValorCN(Titulo, "N")
                Return dc
            End Function

            ''' <summary>
            ''' Issues a certificate for a precertificate, signed with this certificate's key; a DatosCertificado not yet
            ''' issued may issue only its own precertificate (a self-signed root). Returns the public container of the new
            ''' certificate with its chain, for CompletarCertificado.
            ''' </summary>
            Public Function EmitirCertificado(Precertificado As Byte(), TipoContenido As String, Desde As Date, Hasta As Date,
                                              Politicas As PoliticasCertEnum, EsCA As Boolean) As Byte()
                Dim pet As New Pkcs10CertificationRequest(Precertificado)
                If Not pet.Verify() Then Throw New TSException("El precertificado no es válido", "ERROR.PRECERTIFICADO_NO_VALIDO")
                Dim c = Partes()
                Dim autofirmado = c.Certificado Is Nothing
                If autofirmado AndAlso Not c.ClavePublica.SequenceEqual(PublicaDer(pet.GetPublicKey())) Then
                    Throw New TSException("Un certificado sin emitir sólo puede emitirse a sí mismo", "ERROR.PRECERTIFICADO_NO_VALIDO")
                End If
                Dim sujeto = NombreX509(pet.GetCertificationRequestInfo().Subject.GetValueList(X509Name.CN).FirstOrDefault(), TipoContenido)
                Dim g As New X509V3CertificateGenerator()
                g.SetSerialNumber(New BigInteger(1, Aleatorio(16)))
                g.SetIssuerDN(If(autofirmado, sujeto, c.Certificado.SubjectDN))
                g.SetSubjectDN(sujeto)
                g.SetNotBefore(Desde.ToUniversalTime())
                g.SetNotAfter(Hasta.ToUniversalTime())
                g.SetPublicKey(pet.GetPublicKey())
                g.AddExtension(X509Extensions.BasicConstraints, True, New BasicConstraints(EsCA))
                g.AddExtension(X509Extensions.KeyUsage, True, New KeyUsage(If(EsCA, KeyUsage.KeyCertSign Or KeyUsage.CrlSign,
                                                                               KeyUsage.DigitalSignature Or KeyUsage.NonRepudiation Or KeyUsage.KeyEncipherment)))
                g.AddExtension(OidPoliticas, False, New DerInteger(CInt(Politicas)))
                Dim cert = g.Generate(New Asn1SignatureFactory(Algoritmo, ClavePrivada()))
                Dim cadena = If(autofirmado, New List(Of X509Certificate), {c.Certificado}.Concat(c.Cadena).ToList())
                Return New Contenedor With {.Certificado = cert, .Cadena = cadena, .ClavePublica = PublicaDer(cert.GetPublicKey())}.Bytes()
            End Function

            ''' <summary>Puts the certificate issued for this precertificate (EmitirCertificado's bytes) into the container.</summary>
            Public Sub CompletarCertificado(Certificado As Byte())
                Dim c = Partes(), nuevo = Contenedor.Leer(Certificado)
                If nuevo.Certificado Is Nothing OrElse Not nuevo.ClavePublica.SequenceEqual(c.ClavePublica) Then
                    Throw New TSException("El certificado recibido no corresponde al precertificado", "ERROR.PRECERTIFICADO_NO_VALIDO")
                End If
                nuevo.ClaveCifrada = c.ClaveCifrada
                Cargar(nuevo)
            End Sub

            ''' <summary>Issues this CA's revocation list, listing Revocados as revoked from FechaCreacion.</summary>
            Public Function EmitirCRL(Numero As Long, FechaCreacion As Date, ProximaActualizacion As Date, Revocados As DatosCertificado()) As DatosCRL
                Dim g As New X509V2CrlGenerator()
                g.SetIssuerDN(Emitido().Certificado.SubjectDN)
                g.SetThisUpdate(FechaCreacion.ToUniversalTime())
                g.SetNextUpdate(ProximaActualizacion.ToUniversalTime())
                For Each r In If(Revocados, New DatosCertificado() {})
                    g.AddCrlEntry(r.Emitido().Certificado.SerialNumber, FechaCreacion.ToUniversalTime(), CrlReason.Unspecified)
                Next
                g.AddExtension(X509Extensions.CrlNumber, False, New CrlNumber(BigInteger.ValueOf(Numero)))
                Return New DatosCRL With {.CertIDemisorHex = CertIDhex, .FechaCreacion = FechaCreacion, .NumeroCRL = Numero,
                    .ProximaActualizacion = ProximaActualizacion, .TipoContenidoEmisor = TipoContenido, .TituloEmisor = Titulo,
                    .ContenedorCRLbin = g.Generate(New Asn1SignatureFactory(Algoritmo, ClavePrivada())).GetEncoded()}
            End Function

            Private Shared Function NombreX509(CN As String, OU As String) As X509Name
                If OU Is Nothing Then Return New X509Name(New List(Of DerObjectIdentifier) From {X509Name.CN}, New List(Of String) From {CN})
                Return New X509Name(New List(Of DerObjectIdentifier) From {X509Name.CN, X509Name.OU}, New List(Of String) From {CN, OU})
            End Function

            Private Shared Function PublicaDer(Clave As AsymmetricKeyParameter) As Byte()
                Return SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(Clave).GetEncoded()
            End Function

            Public Overrides Function ToString() As String
                Return Titulo & " (" & ValidoDesde.ToShortDateString() & " - " & ValidoHasta.ToShortDateString() & ")"
            End Function
        End Class

        Public Class DatosCRL
            Public CertIDemisorHex As String
            ''' <summary>The X.509 revocation list (DER); validation reads issuer, dates and entries from it.</summary>
            Public ContenedorCRLbin As Byte()
            Public FechaCreacion As Date
            Public NumeroCRL As Long
            Public ProximaActualizacion As Date
            Public TipoContenidoEmisor As String
            Public TituloEmisor As String
        End Class

        Public Class DatosValidacion
            Public FechaReferencia As Date
            Public Raices As DatosCertificado()
            Public CRLs As DatosCRL()
            ''' <summary>The certificate must carry at least one of these policies; none set admits any.</summary>
            Public Property FlagsPoliticasCertPermitidas As PoliticasCertEnum
            Public Property ModoValidacion As ModoValidacionEnum

            ''' <summary>Intermedios is not kept: the program passes none, and the chains come with the containers.</summary>
            Public Sub New(FechaReferencia As Date, Raices As DatosCertificado(), CRLs As DatosCRL(), Optional Intermedios As DatosCertificado() = Nothing,
                           Optional Politicas As PoliticasCertEnum = 0, Optional Modo As ModoValidacionEnum = ModoValidacionEnum.Normal)
                Me.FechaReferencia = FechaReferencia
                Me.Raices = Raices
                Me.CRLs = CRLs
                FlagsPoliticasCertPermitidas = Politicas
                ModoValidacion = Modo
            End Sub
        End Class

        ''' <summary>What a general file says besides the certificate: nothing the program reads.</summary>
        Public Class InfoFichGeneral
        End Class

    End Class

End Namespace
