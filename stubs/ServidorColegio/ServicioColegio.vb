' Stand-in for the college's WCF service WCFSolderelExterno: the operations that the program calls, on the college's database (bdCOASVD), its members' FTP folders and its root.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.Text
Imports System.Text.Json
Imports System.Threading.Tasks
Imports bdCOASVD
Imports PelroNix.ServicioWCFSolderelExterno
Imports PKICOAS.PKI_SOLDEREL
Imports tsl5.Extensiones

Namespace ServidorColegio

    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Friend Class ServicioColegio
        Implements IWCFSolderelExterno

        Private Const NoAutenticado As String = "Autenticador no válido"
        Private ReadOnly Ajustes As NameValueCollection
        Private ReadOnly Carpeta As String
        Private ReadOnly BaseDatos As tsl5.Datos.BBDD
        Private ReadOnly Raiz As DatosCertificado
        Private ReadOnly Crl As DatosCRL
        ' The last number given, per work (its NTL) and per year of new works; the NTL given to each work that had none.
        Private ReadOnly Ultimos As New Dictionary(Of String, Integer)
        Private ReadOnly NTLs As New Dictionary(Of Integer, String)

        Friend Sub New(Ajustes As NameValueCollection, Carpeta As String, BaseDatos As tsl5.Datos.BBDD, Raiz As DatosCertificado, Crl As DatosCRL)
            Me.Ajustes = Ajustes
            Me.Carpeta = Carpeta
            Me.BaseDatos = BaseDatos
            Me.Raiz = Raiz
            Me.Crl = Crl
        End Sub

        ''' <summary>The authenticator as EnlacePKI.ObtieneAutenticador makes it: "type|time" of this service's clock, then the SHA-1 of "SoldeRel" and that text; it lasts ten minutes.</summary>
        Private Shared Function Autentica(a As Byte()) As Boolean
            If a Is Nothing OrElse a.Length <= 20 Then Return False
            Dim Sello = a.Take(a.Length - 20).ToArray
            If Not New SHA1CryptoServiceProvider().ComputeHash(Encoding.ASCII.GetBytes("SoldeRel").Concat(Sello).ToArray).SequenceEqual(a.Skip(a.Length - 20)) Then Return False
            Dim Partes = Encoding.ASCII.GetString(Sello).Split("|"c)
            Dim Hora As Date
            Return Partes.Length = 2 AndAlso Date.TryParseExact(Partes(1), "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, Hora) AndAlso
                Math.Abs((Date.Now - Hora).TotalMinutes) <= 10
        End Function

        Private Shared Sub ExigeAutenticador(a As Byte())
            If Not Autentica(a) Then Throw New FaultException(NoAutenticado)
        End Sub

        ''' <summary>The login: a user of the list with his password (as the program hashes it) gets the college's database.</summary>
        Public Function aaaa(request As aaaaRequest) As aaaaResponse Implements IWCFSolderelExterno.aaaa
            Dim Respuesta As New aaaaResponse("", request.iU, "")
            Dim Contraseña = Ajustes("Usuario." & request.u)
            If Not Autentica(request.a) Then
                Respuesta.MensajeError = NoAutenticado
            ElseIf Contraseña Is Nothing OrElse tsl5.crypt.SHA1("GarsaNor." & Contraseña) <> request.C Then
                Respuesta.MensajeError = "Usuario o contraseña incorrectos"
            Else
                Respuesta.aaaaResult = JsonSerializer.Serialize(BaseDatos, New JsonSerializerOptions With {.IncludeFields = True})
            End If
            Return Respuesta
        End Function

        Public Function ObtieneHora() As Date Implements IWCFSolderelExterno.ObtieneHora
            Return Date.Now
        End Function

        ''' <summary>
        ''' The document's registration number: its work's NTL (a new "year-NNNNNN" one, kept for the work, when it has none yet) and the next
        ''' number of the work's documents, "NTL.NNN"; each call gives a new one.
        ''' </summary>
        Public Function ObtieneNRL(request As ObtieneNRLRequest) As ObtieneNRLResponse Implements IWCFSolderelExterno.ObtieneNRL
            If Not Autentica(request.a) Then Return New ObtieneNRLResponse("", NoAutenticado)
            Dim bd = Utilidades.NuevaConexion(BaseDatos)
            Dim Documento = bd.Documentos.FirstOrDefault(Function(d) d.idDocumento = request.idDocumento)
            If Documento Is Nothing Then Return New ObtieneNRLResponse("", "El documento " & request.idDocumento & " no está en la base de datos del colegio")
            SyncLock Ultimos
                Dim NTL = Documento.Trabajos.NTL.NothingAVacio
                If (NTL = "" OrElse NTL = "0000") AndAlso Not NTLs.TryGetValue(Documento.idTrabajo, NTL) Then
                    Dim Año = Date.Now.Year & "-"
                    NTL = Año & Siguiente(Año, bd.Trabajos.Where(Function(t) t.NTL.StartsWith(Año)).ToList.Select(Function(t) CInt(t.NTL.Substring(Año.Length)))).ToString.PadLeft(6, "0"c)
                    NTLs.Add(Documento.idTrabajo, NTL)
                End If
                Dim Numeros = bd.Documentos.Where(Function(d) d.idTrabajo = Documento.idTrabajo AndAlso d.NRL.StartsWith(NTL & ".")).ToList.Select(Function(d) CInt(d.NRL.Substring(NTL.Length + 1)))
                Return New ObtieneNRLResponse(NTL & "." & Siguiente(NTL, Numeros).ToString.PadLeft(3, "0"c), "")
            End SyncLock
        End Function

        Private Function Siguiente(Clave As String, Usados As IEnumerable(Of Integer)) As Integer
            Dim Ultimo As Integer
            Ultimos.TryGetValue(Clave, Ultimo)
            Ultimos(Clave) = Math.Max(Ultimo, Usados.DefaultIfEmpty(0).Max) + 1
            Return Ultimos(Clave)
        End Function

        ''' <summary>SHA-256 of a file of the member's FTP folder (the path as the program gives it), "" when there is none.</summary>
        Public Function SHA256Fichero(a() As Byte, CIFColegiado As String, Fichero As String) As String Implements IWCFSolderelExterno.SHA256Fichero
            ExigeAutenticador(a)
            Dim f = Path.Combine(Carpeta, "FTP", CIFColegiado, Fichero.Replace("\"c, "/"c).TrimStart("/"c))
            Return If(File.Exists(f), CalcularHashSHA256(f), "")
        End Function

        ''' <summary>Payments are not rebuilt: every document is unpaid (0, with no payment number).</summary>
        Public Function ObtieneImportePagado(request As ObtieneImportePagadoRequest) As ObtieneImportePagadoResponse Implements IWCFSolderelExterno.ObtieneImportePagado
            ExigeAutenticador(request.a)
            Return New ObtieneImportePagadoResponse(0, 0)
        End Function

        ''' <summary>Writes the report to Excepciones.log, and the screen capture beside it.</summary>
        Public Sub ComunicaExcepcionConCaptura(a() As Byte, NumeroInstalacion As String, MensajeError As String, CapturaPantalla() As Byte) Implements IWCFSolderelExterno.ComunicaExcepcionConCaptura
            ExigeAutenticador(a)
            Dim Captura = ""
            SyncLock Ultimos
                Directory.CreateDirectory(Carpeta)
                If CapturaPantalla IsNot Nothing Then
                    Captura = "Captura_" & Date.Now.ToString("yyyyMMddHHmmssfff") & ".png"
                    File.WriteAllBytes(Path.Combine(Carpeta, Captura), CapturaPantalla)
                End If
                File.AppendAllText(Path.Combine(Carpeta, "Excepciones.log"), Date.Now.ToString("s") & "|" & NumeroInstalacion & "|" & Captura & "|" & MensajeError & vbCrLf)
            End SyncLock
        End Sub

#Region " Certificates"

        ''' <summary>A member's first certificate, authorised with the key the college gave him; refused while he holds one in force.</summary>
        Public Function ObtieneCertificadoG2(request As ObtieneCertificadoG2Request) As ObtieneCertificadoG2Response Implements IWCFSolderelExterno.ObtieneCertificadoG2
            Dim Respuesta As New ObtieneCertificadoG2Response(Nothing, "", "")
            Try
                Dim bd = Utilidades.NuevaConexion(BaseDatos)
                Dim Colegiado = Solicitante(bd, request.a, request.NumeroColegiado, request.Precertificado, request.CRCPrecertificado)
                Dim Clave = Ajustes("ClaveCertificado." & Colegiado.NIF)
                If Clave Is Nothing OrElse request.Contraseña <> Clave Then Throw New Exception("La clave para la generación del certificado no es correcta")
                If Vigente(bd, Colegiado) IsNot Nothing Then Throw New Exception("Certificado ya emitido para el colegiado " & Colegiado.NumeroColegiado & ": renueve el que tiene")
                Respuesta.ObtieneCertificadoG2Result = Emite(request.Precertificado)
                Respuesta.CRC = CRC(Respuesta.ObtieneCertificadoG2Result)
            Catch ex As Exception
                Respuesta.MensajeError = ex.Message
            End Try
            Return Respuesta
        End Function

        ''' <summary>The renewal: the new precertificate in a file signed with a certificate in force, for a member who may renew.</summary>
        Public Function ObtieneCertificadoRenovadoG2(request As ObtieneCertificadoRenovadoG2Request) As ObtieneCertificadoRenovadoG2Response Implements IWCFSolderelExterno.ObtieneCertificadoRenovadoG2
            Dim Respuesta As New ObtieneCertificadoRenovadoG2Response(Nothing, "", "")
            Dim Fichero = Path.GetTempFileName(), Precertificado = Path.GetTempFileName()
            Try
                Dim bd = Utilidades.NuevaConexion(BaseDatos)
                Dim Colegiado = Solicitante(bd, request.a, request.NumeroColegiado, request.Renovacion, request.CRCPrecertificado)
                Dim Actual = Vigente(bd, Colegiado)
                If Actual Is Nothing Then Throw New Exception("El colegiado " & Colegiado.NumeroColegiado & " no tiene un certificado en vigor que renovar")
                PermiteRenovar(Actual, request.Exigir90DiasMinimo)
                File.WriteAllBytes(Fichero, request.Renovacion)
                Dim Info = LeerFichFirmado(Fichero, New DatosValidacion(Date.Now, {Raiz}, {Crl}, Nothing, PoliticasCertEnum.FirmaEnTrabajosColegiados), Precertificado)
                If Info.TipoFichBase <> "RENOVACION_CERTIFICADO_1" Then Throw New Exception("El fichero no es una renovación de certificado")
                Respuesta.ObtieneCertificadoRenovadoG2Result = Emite(File.ReadAllBytes(Precertificado))
                Respuesta.CRC = CRC(Respuesta.ObtieneCertificadoRenovadoG2Result)
            Catch ex As Exception
                Respuesta.MensajeError = ex.Message
            Finally
                File.Delete(Fichero)
                File.Delete(Precertificado)
            End Try
            Return Respuesta
        End Function

        ''' <summary>Whether the member may renew this certificate of his: not revoked nor expired and, with Exigir90DiasMinimo, in its last 90 days.</summary>
        Public Function CompruebaPermisoRenovacion(request As CompruebaPermisoRenovacionRequest) As CompruebaPermisoRenovacionResponse Implements IWCFSolderelExterno.CompruebaPermisoRenovacion
            Try
                If Not Autentica(request.a) Then Throw New Exception(NoAutenticado)
                Dim bd = Utilidades.NuevaConexion(BaseDatos)
                Dim Colegiado = bd.Colegiados.FirstOrDefault(Function(c) c.NumeroColegiado = request.NumeroColegiado)
                If Colegiado Is Nothing Then Throw New Exception("No existe el colegiado " & request.NumeroColegiado)
                Dim Actual = bd.certificadosrelacionados.FirstOrDefault(Function(c) c.CERT_ID = request.CERT_ID AndAlso c.CIF = Colegiado.NIF)
                If Actual Is Nothing Then Throw New Exception("El certificado no es del colegiado " & request.NumeroColegiado)
                If Actual.FechaRevocacion IsNot Nothing Then Throw New Exception("El certificado está revocado: solicite uno nuevo")
                If Actual.FechaCaducidad < Date.Now Then Throw New Exception("El certificado está caducado: solicite uno nuevo")
                PermiteRenovar(Actual, request.Exigir90DiasMinimo)
                Return New CompruebaPermisoRenovacionResponse(True, "")
            Catch ex As Exception
                Return New CompruebaPermisoRenovacionResponse(False, ex.Message)
            End Try
        End Function

        Private Shared Sub PermiteRenovar(Actual As certificadosrelacionados, Exigir90DiasMinimo As Boolean)
            If Exigir90DiasMinimo AndAlso Actual.FechaCaducidad > Date.Now.AddDays(90) Then
                Throw New Exception("El certificado sólo puede renovarse en los 90 días anteriores a su caducidad (" & Actual.FechaCaducidad.Value.ToShortDateString & ")")
            End If
        End Sub

        ''' <summary>The member of a certificate request, once its authenticator and the CRC of its data check out.</summary>
        Private Shared Function Solicitante(bd As COASVDEntities, a As Byte(), NumeroColegiado As String, Datos As Byte(), CRCDatos As String) As Colegiados
            If Not Autentica(a) Then Throw New Exception(NoAutenticado)
            If Datos Is Nothing OrElse CRC(Datos) <> CRCDatos Then Throw New Exception("Los datos de la petición no son correctos. Vuelva a intentarlo.")
            Dim Colegiado = bd.Colegiados.FirstOrDefault(Function(c) c.NumeroColegiado = NumeroColegiado)
            If Colegiado Is Nothing Then Throw New Exception("No existe el colegiado " & NumeroColegiado)
            Return Colegiado
        End Function

        ''' <summary>The member's newest certificate in force, not revoked.</summary>
        Private Shared Function Vigente(bd As COASVDEntities, Colegiado As Colegiados) As certificadosrelacionados
            Return bd.certificadosrelacionados.Where(Function(c) c.CIF = Colegiado.NIF AndAlso c.FechaRevocacion Is Nothing AndAlso c.FechaCaducidad > Date.Now).
                OrderByDescending(Function(c) c.FechaCaducidad).FirstOrDefault
        End Function

        ''' <summary>A member's certificate for two years, issued by the root with every use that the program asks of a member's certificate.</summary>
        Private Function Emite(Precertificado As Byte()) As Byte()
            Return Raiz.EmitirCertificado(Precertificado, "<COLEGIADO>", Date.Now, Date.Now.AddYears(2),
                PoliticasCertEnum.FirmaEnTrabajosColegiados Or PoliticasCertEnum.FIR_ADMON_USO Or PoliticasCertEnum.ARQUITECTO Or PoliticasCertEnum.NORMAL Or
                PoliticasCertEnum.RC_AC_AP Or PoliticasCertEnum.PIK_POL_PRUEBAS, False)
        End Function

        ''' <summary>As the program's EnlacePKI.ObtieneCRC: the SHA-1 of the data in hex.</summary>
        Private Shared Function CRC(Datos As Byte()) As String
            Return BitConverter.ToString(New SHA1CryptoServiceProvider().ComputeHash(Datos)).Replace("-", "")
        End Function

#End Region

#Region " Task twins of the operations above, and the operations that the program never calls"

        Public Function aaaaAsync(request As aaaaRequest) As Task(Of aaaaResponse) Implements IWCFSolderelExterno.aaaaAsync
            Return Task.FromResult(aaaa(request))
        End Function

        Public Function ObtieneHoraAsync() As Task(Of Date) Implements IWCFSolderelExterno.ObtieneHoraAsync
            Return Task.FromResult(ObtieneHora())
        End Function

        Public Function ObtieneNRLAsync(request As ObtieneNRLRequest) As Task(Of ObtieneNRLResponse) Implements IWCFSolderelExterno.ObtieneNRLAsync
            Return Task.FromResult(ObtieneNRL(request))
        End Function

        Public Function SHA256FicheroAsync(a() As Byte, CIFColegiado As String, Fichero As String) As Task(Of String) Implements IWCFSolderelExterno.SHA256FicheroAsync
            Return Task.FromResult(SHA256Fichero(a, CIFColegiado, Fichero))
        End Function

        Public Function ObtieneImportePagadoAsync(request As ObtieneImportePagadoRequest) As Task(Of ObtieneImportePagadoResponse) Implements IWCFSolderelExterno.ObtieneImportePagadoAsync
            Return Task.FromResult(ObtieneImportePagado(request))
        End Function

        Public Function ComunicaExcepcionConCapturaAsync(a() As Byte, NumeroInstalacion As String, MensajeError As String, CapturaPantalla() As Byte) As Task Implements IWCFSolderelExterno.ComunicaExcepcionConCapturaAsync
            ComunicaExcepcionConCaptura(a, NumeroInstalacion, MensajeError, CapturaPantalla)
            Return Task.CompletedTask
        End Function

        Public Function ObtieneCertificadoG2Async(request As ObtieneCertificadoG2Request) As Task(Of ObtieneCertificadoG2Response) Implements IWCFSolderelExterno.ObtieneCertificadoG2Async
            Return Task.FromResult(ObtieneCertificadoG2(request))
        End Function

        Public Function ObtieneCertificadoRenovadoG2Async(request As ObtieneCertificadoRenovadoG2Request) As Task(Of ObtieneCertificadoRenovadoG2Response) Implements IWCFSolderelExterno.ObtieneCertificadoRenovadoG2Async
            Return Task.FromResult(ObtieneCertificadoRenovadoG2(request))
        End Function

        Public Function CompruebaPermisoRenovacionAsync(request As CompruebaPermisoRenovacionRequest) As Task(Of CompruebaPermisoRenovacionResponse) Implements IWCFSolderelExterno.CompruebaPermisoRenovacionAsync
            Return Task.FromResult(CompruebaPermisoRenovacion(request))
        End Function

        Public Function aa(request As aaRequest) As aaResponse Implements IWCFSolderelExterno.aa
            Throw New NotSupportedException()
        End Function

        Public Function aaAsync(request As aaRequest) As Task(Of aaResponse) Implements IWCFSolderelExterno.aaAsync
            Throw New NotSupportedException()
        End Function

        Public Function aaa(request As aaaRequest) As aaaResponse Implements IWCFSolderelExterno.aaa
            Throw New NotSupportedException()
        End Function

        Public Function aaaAsync(request As aaaRequest) As Task(Of aaaResponse) Implements IWCFSolderelExterno.aaaAsync
            Throw New NotSupportedException()
        End Function

        Public Function DesasignarPagoAnticipado(request As DesasignarPagoAnticipadoRequest) As DesasignarPagoAnticipadoResponse Implements IWCFSolderelExterno.DesasignarPagoAnticipado
            Throw New NotSupportedException()
        End Function

        Public Function DesasignarPagoAnticipadoAsync(request As DesasignarPagoAnticipadoRequest) As Task(Of DesasignarPagoAnticipadoResponse) Implements IWCFSolderelExterno.DesasignarPagoAnticipadoAsync
            Throw New NotSupportedException()
        End Function

        Public Sub ComunicaExcepcion(a() As Byte, NumeroInstalacion As String, MensajeError As String) Implements IWCFSolderelExterno.ComunicaExcepcion
            Throw New NotSupportedException()
        End Sub

        Public Function ComunicaExcepcionAsync(a() As Byte, NumeroInstalacion As String, MensajeError As String) As Task Implements IWCFSolderelExterno.ComunicaExcepcionAsync
            Throw New NotSupportedException()
        End Function

        Public Sub GuardaCP(a() As Byte, CodigoPostal As String, CodigoMunicipio As String, DescripcionAdicional As String, idColegiado As Integer) Implements IWCFSolderelExterno.GuardaCP
            Throw New NotSupportedException()
        End Sub

        Public Function GuardaCPAsync(a() As Byte, CodigoPostal As String, CodigoMunicipio As String, DescripcionAdicional As String, idColegiado As Integer) As Task Implements IWCFSolderelExterno.GuardaCPAsync
            Throw New NotSupportedException()
        End Function

        Public Sub GuardaCertCol(a() As Byte, FichContCert() As Byte) Implements IWCFSolderelExterno.GuardaCertCol
            Throw New NotSupportedException()
        End Sub

        Public Function GuardaCertColAsync(a() As Byte, FichContCert() As Byte) As Task Implements IWCFSolderelExterno.GuardaCertColAsync
            Throw New NotSupportedException()
        End Function

#End Region

    End Class

End Namespace
