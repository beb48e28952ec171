' Stand-in for the PKI library PKIcoas: the signed and encrypted files of PKI_SOLDEREL (signature blocks, signed containers, encryption to recipients).
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Org.BouncyCastle.Crypto.Digests
Imports Org.BouncyCastle.Crypto.Encodings
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Security

Namespace PKICOAS

    Partial Public Class PKI_SOLDEREL

        Private Const MagiaBloque As String = "PKIBLOQ1"
        Private Const MagiaFirmado As String = "PKIFIRM1"
        Private Const MagiaEncriptado As String = "PKICIFR1"

        ''' <summary>A recipient of an encrypted file; unless OmitirValidacion its certificate is validated first.</summary>
        Public Class DatosDestinatario
            Friend Certificado As DatosCertificado, OmitirValidacion As Boolean
            Public Sub New(Certificado As DatosCertificado, OmitirValidacion As Boolean)
                Me.Certificado = Certificado
                Me.OmitirValidacion = OmitirValidacion
            End Sub
        End Class

        ''' <summary>
        ''' A signer of a signature block: the current signer signs now (its certificate validated unless
        ''' OmitirValidacion); one that already signed keeps its signature from the previous block; others stay pending.
        ''' </summary>
        Public Class DatosFirmante
            Friend Certificado As DatosCertificado, OmitirValidacion, YaFirmo, FirmanteActual As Boolean
            Public Sub New(Certificado As DatosCertificado, OmitirValidacion As Boolean, YaFirmo As Boolean, FirmanteActual As Boolean)
                Me.Certificado = Certificado
                Me.OmitirValidacion = OmitirValidacion
                Me.YaFirmo = YaFirmo
                Me.FirmanteActual = FirmanteActual
            End Sub
        End Class

        ''' <summary>What a signed (or encrypted) file says besides its content.</summary>
        Public Class InfoFichFirmado
            Public TipoFichBase As String
            Public FechaCreacion As Date
        End Class

        ' One entry of a signature block; Fecha and Valor are empty while the signer has not signed.
        Private Class Firma
            Public Titulo, CertID, Fecha As String, Contenedor, Valor As Byte()
        End Class

        ' Signature block: identifier, description, SHA-256 (hex) of the content, then the signers in order
        ' (title, CERT_ID, public key container, date, RSA-SHA256 signature).
        Private Class Bloque
            Public Identificador, Descripcion, Hash As String, Firmas As New List(Of Firma)

            Public Function DatosFirmados(f As Firma) As Byte()
                Return Encoding.UTF8.GetBytes(String.Join("|", Hash, Identificador, Descripcion, f.Fecha, f.CertID))
            End Function
        End Class

#Region "Signature blocks"

        ''' <summary>Signs the file's content for Firmantes, in one block with the signatures kept from BloqueAnterior.</summary>
        Public Shared Function Firmar(Fichero As String, Identificador As String, Descripcion As String, Firmantes As DatosFirmante(),
                                      DV As DatosValidacion, BloqueAnterior As Byte(), Optional Prog As Progreso = Nothing,
                                      Optional TextoAntes As String = Nothing, Optional TextoDespues As String = Nothing) As Byte()
            Using fs = File.OpenRead(Fichero)
                Return FirmarHash(Copiar(fs, Stream.Null, fs.Length, Prog), Identificador, Descripcion, Firmantes, DV, BloqueAnterior, TextoAntes, TextoDespues)
            End Using
        End Function

        Public Shared Function Firmar(Contenido As Byte(), Identificador As String, Descripcion As String, Firmantes As DatosFirmante(),
                                      DV As DatosValidacion, BloqueAnterior As Byte()) As Byte()
            Using h = SHA256.Create()
                Return FirmarHash(h.ComputeHash(Contenido), Identificador, Descripcion, Firmantes, DV, BloqueAnterior, Nothing, Nothing)
            End Using
        End Function

        Private Shared Function FirmarHash(Hash As Byte(), Identificador As String, Descripcion As String, Firmantes As DatosFirmante(),
                                           DV As DatosValidacion, BloqueAnterior As Byte(), TextoAntes As String, TextoDespues As String) As Byte()
            Dim b As New Bloque With {.Identificador = If(Identificador, ""), .Descripcion = If(Descripcion, ""), .Hash = Hex(Hash)}
            ' Earlier signatures count only over the same content, identifier and description.
            Dim anteriores As New List(Of Firma)
            If EsFormato(BloqueAnterior, MagiaBloque) Then
                Dim a = LeerBloque(BloqueAnterior)
                If a.Hash = b.Hash AndAlso a.Identificador = b.Identificador AndAlso a.Descripcion = b.Descripcion Then anteriores = a.Firmas.Where(Function(x) x.Valor.Length > 0).ToList()
            End If
            For Each f In Firmantes
                Dim dc = f.Certificado
                Dim previa = anteriores.FirstOrDefault(Function(x) x.CertID = dc.CertIDhex OrElse x.Titulo = dc.Titulo)
                If f.FirmanteActual Then
                    If Not f.OmitirValidacion Then Validar(dc, DV)
                    Dim c = dc.Partes()
                    Dim nueva As New Firma With {.Titulo = dc.Titulo, .CertID = c.IdCertificado(), .Fecha = DateToString(Now), .Contenedor = c.Bytes(False)}
                    Dim s = SignerUtilities.GetSigner(Algoritmo)
                    s.Init(True, dc.ClavePrivada(DatosCertificado.TextoContraseña(TextoAntes, TextoDespues, dc.Titulo)))
                    Dim datos = b.DatosFirmados(nueva)
                    s.BlockUpdate(datos, 0, datos.Length)
                    nueva.Valor = s.GenerateSignature()
                    b.Firmas.Add(nueva)
                ElseIf previa IsNot Nothing Then
                    b.Firmas.Add(previa)
                ElseIf f.YaFirmo Then
                    Throw New TSException("La firma de " & dc.Titulo & " no corresponde a este fichero. Elimine las firmas y fírmelo de nuevo.", "ERROR.FIRMA_NO_VALIDA")
                Else
                    b.Firmas.Add(New Firma With {.Titulo = dc.Titulo, .CertID = dc.CertIDhex, .Fecha = "", .Contenedor = Vacio, .Valor = Vacio})
                End If
            Next
            Return EnMemoria(MagiaBloque, Sub(bw)
                                              Escribir(bw, b.Identificador, b.Descripcion, b.Hash)
                                              bw.Write(b.Firmas.Count)
                                              For Each f In b.Firmas
                                                  Escribir(bw, f.Titulo, f.CertID, f.Fecha)
                                                  EscribirBytes(bw, f.Contenedor)
                                                  EscribirBytes(bw, f.Valor)
                                              Next
                                          End Sub)
        End Function

        Private Shared Function LeerBloque(Datos As Byte()) As Bloque
            If Datos Is Nothing Then Throw New TSException("No hay bloque de firma", "ERROR.FIRMA_NO_VALIDA")
            Dim br = Abrir(New MemoryStream(Datos), MagiaBloque)
            Dim b As New Bloque With {.Identificador = br.ReadString(), .Descripcion = br.ReadString(), .Hash = br.ReadString()}
            For i = 1 To br.ReadInt32()
                b.Firmas.Add(New Firma With {.Titulo = br.ReadString(), .CertID = br.ReadString(), .Fecha = br.ReadString(), .Contenedor = LeerBytes(br), .Valor = LeerBytes(br)})
            Next
            Return b
        End Function

        ''' <summary>
        ''' Checks that the block is over content with this hash. Verificar: there must be at least one signature, each
        ''' signature must verify and (with DV) its certificate be valid; a co-signer still pending is allowed.
        ''' </summary>
        Private Shared Sub ComprobarBloque(b As Bloque, Hash As String, DV As DatosValidacion, Verificar As Boolean)
            If b.Hash <> Hash Then Throw New TSException("El bloque de firma no corresponde al contenido del fichero", "ERROR.FIRMA_NO_VALIDA")
            If Not Verificar Then Return
            Dim firmadas = b.Firmas.Where(Function(x) x.Valor.Length > 0).ToList()
            For Each f In firmadas
                Dim dc = ContenedorClavesBinAdatosCertificado(f.Contenedor)
                Dim s = SignerUtilities.GetSigner(Algoritmo)
                s.Init(False, dc.Partes().Certificado.GetPublicKey())
                Dim datos = b.DatosFirmados(f)
                s.BlockUpdate(datos, 0, datos.Length)
                If dc.CertIDhex <> f.CertID OrElse Not s.VerifySignature(f.Valor) Then Throw New TSException("La firma de " & f.Titulo & " no es válida", "ERROR.FIRMA_NO_VALIDA")
                If DV IsNot Nothing Then Validar(dc, DV)
            Next
            If firmadas.Count = 0 Then Throw New TSException("El fichero no tiene ninguna firma", "ERROR.FIRMA_NO_VALIDA")
        End Sub

        Private Shared Sub Validar(dc As DatosCertificado, DV As DatosValidacion)
            Dim motivo As String = Nothing
            If Not dc.EsValido(DV, motivo) Then Throw New TSException("Certificado no válido: " & motivo, "CERTIFICADO_NO_VALIDO")
        End Sub

#End Region

#Region "Signed files"

        ''' <summary>Runs a writer from Fichero to Destino; a failed write leaves no Destino behind.</summary>
        Private Shared Sub EnFichero(Fichero As String, Destino As String, Sobrescribir As Boolean, Escribir As Action(Of Stream, Stream))
            If Not Sobrescribir AndAlso File.Exists(Destino) Then Throw Existe(Destino)
            Try
                Using ent = File.OpenRead(Fichero), sal As New FileStream(Destino, FileMode.Create, FileAccess.ReadWrite)
                    Escribir(ent, sal)
                End Using
            Catch
                File.Delete(Destino)
                Throw
            End Try
        End Sub

        Private Shared Function EnMemoria(Contenido As Byte(), Escribir As Action(Of Stream, Stream)) As Byte()
            Using ent As New MemoryStream(Contenido), sal As New MemoryStream
                Escribir(ent, sal)
                Return sal.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Writes the signed file: type, date, attributes ("KEY=VALUE"), the environment files' names and SHA-256,
        ''' the signature block (checked against the content and DV first) and the content.
        ''' </summary>
        Public Shared Sub CrearFichFirmado(Fichero As String, TipoFichBase As String, BloqueFirma As Byte(), FicherosEntorno As String(),
                                           Atributos As String(), DV As DatosValidacion, FicheroDestino As String, Optional Prog As Progreso = Nothing,
                                           Optional Cancelacion As CancellationToken = Nothing, Optional Sobrescribir As Boolean = False)
            EnFichero(Fichero, FicheroDestino, Sobrescribir, Sub(ent, sal) EscribirFirmado(ent, sal, TipoFichBase, BloqueFirma, FicherosEntorno, Atributos, DV, Prog, Cancelacion))
        End Sub

        Public Shared Function CrearFichFirmado(Contenido As Byte(), TipoFichBase As String, BloqueFirma As Byte(), FicherosEntorno As String(),
                                                Atributos As String(), DV As DatosValidacion) As Byte()
            Return EnMemoria(Contenido, Sub(ent, sal) EscribirFirmado(ent, sal, TipoFichBase, BloqueFirma, FicherosEntorno, Atributos, DV, Nothing, Nothing))
        End Function

        Private Shared Sub EscribirFirmado(Ent As Stream, Sal As Stream, Tipo As String, BloqueFirma As Byte(), Entorno As String(),
                                           Atributos As String(), DV As DatosValidacion, Prog As Progreso, Cancelacion As CancellationToken)
            ComprobarBloque(LeerBloque(BloqueFirma), Hex(Copiar(Ent, Stream.Null, Long.MaxValue, Nothing, Cancelacion)), DV, True)
            Ent.Position = 0
            Dim bw = Escritor(Sal, MagiaFirmado)
            Escribir(bw, Tipo, DateToString(Now))
            EscribirTextos(bw, Atributos)
            EscribirTextos(bw, If(Entorno, New String() {}).Select(Function(f) Path.GetFileName(f) & "=" & CalcularHashSHA256(f)))
            EscribirBytes(bw, BloqueFirma)
            bw.Flush()
            Copiar(Ent, Sal, Ent.Length, Prog, Cancelacion)
            Sellar(Sal, MagiaFirmado)
        End Sub

        ''' <summary>Extracts the content to FicheroDestino after checking the file, the signatures and their certificates against DV.</summary>
        Public Shared Function LeerFichFirmado(Fichero As String, DV As DatosValidacion, FicheroDestino As String) As InfoFichFirmado
            Return LeerFirmado(Fichero, FicheroDestino, DV, True, Nothing, Nothing, True)
        End Function

        ''' <summary>Extracts the content to FicheroDestino checking only that the file is whole (ComprobarHash) and matches its block.</summary>
        Public Shared Function LeerFichFirmadoSinValidarFirmas(Fichero As String, FicheroDestino As String, Optional Prog As Progreso = Nothing,
                                                               Optional Cancelacion As CancellationToken = Nothing, Optional Sobrescribir As Boolean = False,
                                                               Optional ComprobarHash As Boolean = True) As InfoFichFirmado
            If Not Sobrescribir AndAlso File.Exists(FicheroDestino) Then Throw Existe(FicheroDestino)
            Return LeerFirmado(Fichero, FicheroDestino, Nothing, ComprobarHash, Prog, Cancelacion, False)
        End Function

        Private Shared Function LeerFirmado(Fichero As String, Destino As String, DV As DatosValidacion, ComprobarHash As Boolean,
                                            Prog As Progreso, Cancelacion As CancellationToken, Verificar As Boolean) As InfoFichFirmado
            Dim info As New InfoFichFirmado
            Using ent = File.OpenRead(Fichero)
                Dim br = Abrir(ent, MagiaFirmado, ComprobarHash)
                info.TipoFichBase = br.ReadString()
                info.FechaCreacion = StringToDate(br.ReadString())
                ' Attributes and environment files: nobody reads them back.
                LeerTextos(br)
                LeerTextos(br)
                Dim b = LeerBloque(LeerBytes(br))
                Dim hash As String
                Using sal As New FileStream(Destino, FileMode.Create)
                    hash = Hex(Copiar(ent, sal, ent.Length - ent.Position, Prog, Cancelacion))
                End Using
                Try
                    ComprobarBloque(b, hash, DV, Verificar)
                Catch
                    File.Delete(Destino)
                    Throw
                End Try
            End Using
            Return info
        End Function

#End Region

#Region "Encrypted files"

        ''' <summary>
        ''' Encrypts the file for the recipients: type, date, attributes, then per recipient its CERT_ID and the
        ''' AES-256 key wrapped with RSA-OAEP (SHA-256), the IV and the content (deflated when Comprimir) in AES-256-CBC.
        ''' </summary>
        Public Shared Sub CrearFichEncriptado(Fichero As String, TipoFichBase As String, Destinatarios As DatosDestinatario(), Atributos As String(),
                                              DV As DatosValidacion, FicheroDestino As String, Optional Prog As Progreso = Nothing,
                                              Optional Cancelacion As CancellationToken = Nothing, Optional Sobrescribir As Boolean = False,
                                              Optional Comprimir As Boolean = True)
            EnFichero(Fichero, FicheroDestino, Sobrescribir, Sub(ent, sal) EscribirEncriptado(ent, sal, TipoFichBase, Destinatarios, Atributos, DV, Comprimir, Prog, Cancelacion))
        End Sub

        Public Shared Function CrearFichEncriptado(Contenido As Byte(), TipoFichBase As String, Destinatarios As DatosDestinatario(), Atributos As String(),
                                                   DV As DatosValidacion, Optional Comprimir As Boolean = True) As Byte()
            Return EnMemoria(Contenido, Sub(ent, sal) EscribirEncriptado(ent, sal, TipoFichBase, Destinatarios, Atributos, DV, Comprimir, Nothing, Nothing))
        End Function

        Private Shared Sub EscribirEncriptado(Ent As Stream, Sal As Stream, Tipo As String, Destinatarios As DatosDestinatario(), Atributos As String(),
                                              DV As DatosValidacion, Comprimir As Boolean, Prog As Progreso, Cancelacion As CancellationToken)
            Using a = Aes.Create()
                Dim bw = Escritor(Sal, MagiaEncriptado)
                Escribir(bw, Tipo, DateToString(Now))
                EscribirTextos(bw, Atributos)
                bw.Write(Comprimir)
                bw.Write(Destinatarios.Length)
                For Each d In Destinatarios
                    If Not d.OmitirValidacion Then Validar(d.Certificado, DV)
                    Dim c = d.Certificado.Partes()
                    Dim oaep As New OaepEncoding(New RsaEngine(), New Sha256Digest())
                    oaep.Init(True, c.Certificado.GetPublicKey())
                    bw.Write(c.IdCertificado())
                    EscribirBytes(bw, oaep.ProcessBlock(a.Key, 0, a.Key.Length))
                Next
                bw.Write(a.IV)
                bw.Flush()
                Using cifrado As New CryptoStream(Sal, a.CreateEncryptor(), CryptoStreamMode.Write, True)
                    If Comprimir Then
                        Using z As New DeflateStream(cifrado, CompressionMode.Compress, True)
                            Copiar(Ent, z, Ent.Length, Prog, Cancelacion)
                        End Using
                    Else
                        Copiar(Ent, cifrado, Ent.Length, Prog, Cancelacion)
                    End If
                End Using
            End Using
            Sellar(Sal, MagiaEncriptado)
        End Sub

        ''' <summary>
        ''' Decrypts the file into FicheroDestino with whichever of Certificados it was encrypted for (its private key is
        ''' opened as for signing); TSException CERTIFICADO_NO_ENCONTRADO when none.
        ''' </summary>
        Public Shared Function LeerFichEncriptado(Fichero As String, Certificados As DatosCertificado(), FicheroDestino As String) As InfoFichFirmado
            Dim info As New InfoFichFirmado
            Using ent = File.OpenRead(Fichero)
                Dim br = Abrir(ent, MagiaEncriptado)
                info.TipoFichBase = br.ReadString()
                info.FechaCreacion = StringToDate(br.ReadString())
                LeerTextos(br) ' the attributes: nobody reads them back
                Dim comprimido = br.ReadBoolean()
                Dim claves As New Dictionary(Of String, Byte())
                For i = 1 To br.ReadInt32()
                    claves(br.ReadString()) = LeerBytes(br)
                Next
                Dim iv = br.ReadBytes(16)
                Dim dc = Certificados.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.ContenedorClavesBin IsNot Nothing AndAlso claves.ContainsKey(x.Partes().IdCertificado()))
                If dc Is Nothing Then Throw New TSException("El fichero está cifrado para un certificado que no está disponible en este equipo", "CERTIFICADO_NO_ENCONTRADO")
                Dim oaep As New OaepEncoding(New RsaEngine(), New Sha256Digest())
                oaep.Init(False, dc.ClavePrivada())
                Dim envuelta = claves(dc.Partes().IdCertificado())
                Using a = Aes.Create(), descifrado As New CryptoStream(ent, a.CreateDecryptor(oaep.ProcessBlock(envuelta, 0, envuelta.Length), iv), CryptoStreamMode.Read),
                      origen = If(comprimido, CType(New DeflateStream(descifrado, CompressionMode.Decompress), Stream), descifrado),
                      sal As New FileStream(FicheroDestino, FileMode.Create)
                    Copiar(origen, sal, Long.MaxValue)
                End Using
            End Using
            Return info
        End Function

#End Region

    End Class

End Namespace
