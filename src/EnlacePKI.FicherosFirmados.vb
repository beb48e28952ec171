Imports System.IO
Imports System.Windows

Imports PKICOAS
Imports PKICOAS.PKI_SOLDEREL
Imports tsl5
Imports tsl5.Extensiones
Imports tsWPF
Imports tsl5.Ficheros
Imports ComponentAce.Compression.ZipForge
Imports HF = tsl5.FormatoFechasEnum

Imports bdCOASVD
Imports System.Security.Cryptography
Imports DevExpress.Xpf.Core

Partial Public Class EnlacePKI

#Region "Aqui empiezan los métodos que no son de formularios: Sin Finnalizar"

    ''' <summary>
    ''' Signs the zip package of the document's latest FicherosColegiados for the signer
    ''' NIFFirmante, building the zip first when needed, then updates states and saves through uc.
    ''' Errors are shown to the user and not rethrown.
    ''' </summary>
    Friend Shared Sub FirmarZIP(bd As COASVDEntities, uc As tsUserControl, Documento As Documentos, NIFFirmante As String)
        ' Lets a cancelled run delete the zip only when this call created it.
        Dim CrearFicheroAFirmar As Boolean = False
        Dim FicheroAFirmar As String = Nothing
        Try
            Dim Firmante As Firmantes
            ' Last throws when the document has no FicherosColegiados rows, and First throws when
            ' NIFFirmante is not among its Firmantes; both end in the message box in the catch.
            Dim FicherosColegiados As FicherosColegiados = (From x In Documento.FicherosColegiados Order By x.NumeroFichero).Last
            Firmante = (From x In FicherosColegiados.Firmantes Where x.Colegiados.NIF = NIFFirmante).First
            ' For example, file number 7 gives "<NRL>_007", and the package is "<NRL>_007.zip"
            ' under DOCUMENTOS_COLEGIADOS.
            Dim NombreDelFichero As String = Documento.NRL & "_" & Firmante.FicherosColegiados.NumeroFichero.ToString.PadLeft(3, "0"c)
            FicheroAFirmar = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & NombreDelFichero & ".zip"
            ' The package is rebuilt when it is missing or no hash has been recorded yet; an
            ' existing zip with an empty hash is deleted first.
            If Not IO.File.Exists(FicheroAFirmar) OrElse Firmante.FicherosColegiados.HashFichBase1 = "" Then
                CrearFicheroAFirmar = True
                If IO.File.Exists(FicheroAFirmar) Then
                    IO.File.Delete(FicheroAFirmar)
                End If
                ' Any mandatory entry whose NombreFichero is empty stops the process with a
                ' PROCESO_CANCELADO code, so it is handled as a cancellation.
                If (From x In Documento.FicherosDelDocumento Where x.ObligatorioBoolean = True And x.NombreFichero = "").Any Then
                    Throw New TSException("Faltan ficheros obligatorios", "PROCESO_CANCELADO.FALTAN_FICHEROS_OBLIGATORIOS")
                End If
                ' The splash screen is closed while the packaging window is shown and reopened
                ' afterwards.
                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                Dim Frm As New CreacionPaqueteDocumentoDesglosadoAFirmar(bd, Documento, FicheroAFirmar)
                Frm.Iniciar()
                ' The packaging window's own error is rethrown unchanged; a plain cancellation
                ' becomes PROCESO_CANCELADO.CREANDO_PAQUETE_A_FIRMAR.
                If Frm.ex IsNot Nothing Then
                    Throw Frm.ex
                ElseIf Frm.Cancelado Then
                    Throw New TSException("Proceso Cancelado", "PROCESO_CANCELADO.CREANDO_PAQUETE_A_FIRMAR")
                End If
                If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
                DXSplashScreen.SetState("Firmando ...")
            End If

            ' The package counts as changed only when a hash is stored, it differs from the
            ' current SHA-1, no SOLDEREL user is set and at least one signer has already signed;
            ' with no signatures yet, a changed zip is accepted and its hash is overwritten below.
            If Firmante.FicherosColegiados.HashFichBase1 <> "" AndAlso Not Firmante.FicherosColegiados.HashFichBase1 = PKI_SOLDEREL.CalcularHashSHA1(FicheroAFirmar) AndAlso Comun.UsuarioSOLDEREL = "" AndAlso
                 (From x In Firmante.FicherosColegiados.Firmantes Where x.HaFirmado).Count > 0 Then
                Throw New Exception("El fichero firmado original ha sido cambiado. Elimine las firmas y fírmelo de nuevo.")
            End If
            Dim dcFirmante As PKI_SOLDEREL.DatosCertificado = Nothing
            Try
                ' Intercolegial is reset on every call and set to True only when the certificate
                ' lookup fails while a SOLDEREL user is set; dcFirmante then stays Nothing and the
                ' hash-only branch below runs.
                Documento.Intercolegial = False
                dcFirmante = EnlacePKI.ObtieneDCValido(Firmante.Colegiados.NIF, PoliticasCertEnum.FIR_ADMON_USO, True)
            Catch ex As Exception
                If Comun.UsuarioSOLDEREL = "" Then
                    Throw ex
                Else
                    Documento.Intercolegial = True
                End If
            End Try
            ' This hash becomes the reference that later signers are checked against before they
            ' sign.
            Firmante.FicherosColegiados.HashFichBase1 = PKI_SOLDEREL.CalcularHashSHA1(FicheroAFirmar)
            ' Computed before this signer's HaFirmado is set, so it counts only the other signers
            ' still pending.
            Dim FaltanFirmantes As Boolean = (From x In Firmante.FicherosColegiados.Firmantes Where x IsNot Firmante AndAlso Not x.HaFirmado).Count > 0
            If DXSplashScreen.IsActive() Then DXSplashScreen.Close()
            If dcFirmante IsNot Nothing Then

                Dim DCVision As PKI_SOLDEREL.DatosValidacion = EnlacePKI.dv(PoliticasCertEnum.FIR_ADMON_USO, AhoraSqlServer(bd), True)
                ' One entry per Firmantes row of the file, filled in the order of the loop below.
                Dim DatosFirmante(Firmante.FicherosColegiados.Firmantes.Count - 1) As PKI_SOLDEREL.DatosFirmante
                Dim i As Integer
                For Each fir In Firmante.FicherosColegiados.Firmantes.ToList
                    ' Only the current signer's certificate must pass validation; co-signers are
                    ' looked up with ExigirValidez False. The last flag marks the current signer,
                    ' and HaFirmado carries each row's signing status.
                    DatosFirmante(i) = New PKI_SOLDEREL.DatosFirmante(ObtieneDCValido(fir.Colegiados.NIF, PoliticasCertEnum.FIR_ADMON_USO, (fir.Colegiados.NIF = Firmante.Colegiados.NIF)),
                                                                  False, fir.HaFirmado, (fir.Colegiados.NIF = Firmante.Colegiados.NIF))
                    i = i + 1
                Next
                ' The stored BloqueFirma is passed to Firmar and replaced by its result.
                Firmante.FicherosColegiados.BloqueFirma = PKI_SOLDEREL.Firmar(FicheroAFirmar, Documento.NRL, Documento.TiposDocumentos.Descripcion & " " & Documento.Trabajos.DescripcionTrabajo, DatosFirmante, DCVision, Firmante.FicherosColegiados.BloqueFirma)
            Else
                ' Without a certificate, the signature block is just the UTF-8 text of the
                ' package's SHA-1 hash.
                Firmante.FicherosColegiados.BloqueFirma = System.Text.Encoding.UTF8.GetBytes(PKI_SOLDEREL.CalcularHashSHA1(FicheroAFirmar))
            End If
            ' While other signers are pending, the file and document get the intermediate state
            ' values; when this signer is the last one, both become signed.
            If FaltanFirmantes Then
                Firmante.FicherosColegiados.idEstado = 62
                Documento.idEstado = 3
            Else
                Firmante.FicherosColegiados.idEstado = 50
                Documento.idEstado = Estados.EstadosDocumento.Firmado
            End If
            ' Set only after FaltanFirmantes was computed, so this signer does not count as
            ' pending.
            Firmante.HaFirmado = True
            If Not DXSplashScreen.IsActive Then DXSplashScreen.Show(Of SplashScreenJalberen)()
            DXSplashScreen.SetState("Guardando Datos ...")
            ' Guardar persists the changes before RefrescaUC redraws the control.
            uc.Guardar()
            uc.RefrescaUC()
        Catch ex As Exception
            If DXSplashScreen.IsActive() Then DXSplashScreen.Close()
            ' Cancellations go to ErrorNoControlado and remove a zip created by this call; any
            ' other error is shown in a message box.
            If TSException.Es(ex, "PROCESO_CANCELADO.*") Then
                ErrorNoControlado("FirmarClick", ex)
                If CrearFicheroAFirmar Then IO.File.Delete(FicheroAFirmar)
            Else
                DXMessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Finally
            If DXSplashScreen.IsActive() Then DXSplashScreen.Close()
            ' Runs on every exit: restores interactive mode, stops caching passwords and empties
            ' the password cache.
            PKI_SOLDEREL.ModoInteractivo = True
            PKI_SOLDEREL.MaxMinutosInactividadContraseñasEnCache = 0
            PKI_SOLDEREL.VaciarCacheContraseñas()
        End Try
    End Sub

    'Si no existe, crea un registro sobre la tabla FicherosColegiados con el documento y el colegiado actual,.
    Friend Shared Sub GenerarRegistroFicheroAFirmar(Documento As bdCOASVD.Documentos, bd As COASVDEntities)
        Try
            ' Newest file first, so First is the most recent by NumeroFichero.
            Dim FichGen As List(Of bdCOASVD.FicherosColegiados) = (From x In Documento.FicherosColegiados Order By x.NumeroFichero Descending).ToList
            ' A new record is made when there is none or the newest one has already been sent
            ' (FechaEnvio set); otherwise the newest unsent one is reused.
            If FichGen.Count = 0 OrElse FichGen.First.FechaEnvio.HasValue Then
                Dim FicherosColegiados As New FicherosColegiados
                FicherosColegiados.FechaGeneracion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                ' Empty hashes make FirmarZIP build the package the first time it runs for this
                ' record.
                FicherosColegiados.HashFichBase1 = ""
                FicherosColegiados.HashFichBase2 = ""
                FicherosColegiados.idEstado = 47
                Dim numfich As Integer = 0
                If FichGen.Count > 0 Then
                    ' The next number is the highest existing one plus one; for example, existing
                    ' numbers 1 and 3 give 4.
                    numfich = (From x In Documento.FicherosColegiados Select x.NumeroFichero).Max
                End If
                FicherosColegiados.NumeroFichero = numfich + 1
                FicherosColegiados.idColegiadoEnviador = Comun.idColegiado
                AgregaFirmantes(Documento, FicherosColegiados)
                Documento.FicherosColegiados.Add(FicherosColegiados)
                Documento.UltimoEnvio = FicherosColegiados.NumeroFichero
            Else
                ' An unsent record has its signers rebuilt from ArqInter only while no package
                ' hash exists; once one is recorded, its signers are kept.
                If FichGen.Count > 0 AndAlso FichGen.First.HashFichBase1.NothingAVacio = "" Then
                    ' The loop runs from the last index down, so removals from the collection
                    ' during the loop do not skip entries.
                    For i = FichGen.First.Firmantes.Count - 1 To 0 Step -1
                        bd.Firmantes.DeleteObject(FichGen.First.Firmantes(i))
                    Next
                    AgregaFirmantes(Documento, FichGen.First)
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    Friend Shared Sub AgregaFirmantes(Documento As Documentos, ficgen As FicherosColegiados)
        ' One Firmantes row per ArqInter entry, without checking for duplicates.
        For Each dar In Documento.ArqInter
            Dim fir As New Firmantes
            fir.idColegiado = dar.Colegiados.idColegiado
            ficgen.Firmantes.Add(fir)
        Next
    End Sub

    ''' <summary>
    ''' Reads the signed file, validating it under the ARQUITECTO policy at server time, and writes
    ''' its content beside it with a .pdf extension.
    ''' </summary>
    Public Shared Sub ExtraeContenidoDeFicheroAr(FicheroFirmado As String)
        Dim FicheroDestino As String = Path.ChangeExtension(FicheroFirmado, "pdf")
        Dim Info As PKI_SOLDEREL.InfoFichFirmado = PKI_SOLDEREL.LeerFichFirmado(FicheroFirmado,
                                                                EnlacePKI.dv(PKI_SOLDEREL.PoliticasCertEnum.ARQUITECTO, bdCOASVD.Utilidades.AhoraSqlServer(Nothing), True),
                                                                FicheroDestino)
    End Sub

    ''' <summary>
    ''' Same as ExtraeContenidoDeFicheroAr, but validated under the FIR_ADMON_USO policy, which is
    ''' also the one the acknowledgement in GeneraAcuseVisadoRecibido is signed with.
    ''' </summary>
    Public Shared Sub ExtraeContenidoDeFicheroAvr(FicheroFirmado As String)
        Dim FicheroDestino As String = Path.ChangeExtension(FicheroFirmado, "pdf")
        Dim Info As PKI_SOLDEREL.InfoFichFirmado = PKI_SOLDEREL.LeerFichFirmado(FicheroFirmado,
                                                                EnlacePKI.dv(PKI_SOLDEREL.PoliticasCertEnum.FIR_ADMON_USO, bdCOASVD.Utilidades.AhoraSqlServer(Nothing), True),
                                                                FicheroDestino)
    End Sub

    ''' <summary>
    ''' Unpacks a signed file into a .zip beside it without validating signatures, then by default
    ''' extracts the zip's PDFs and deletes the zip.
    ''' </summary>
    Public Shared Function ExtraeContenidoDeFicheroFir(FicheroFirmado As String, Optional ExtraerFicherosDelZip As Boolean = True) As String
        Dim Info As PKI_SOLDEREL.InfoFichFirmado = Nothing
        Dim FicheroDestino As String = Path.ChangeExtension(FicheroFirmado, "zip")
        If Path.GetFileName(FicheroFirmado).StartsWith("0000") Then
            'Si es fichero a borrar no firmado.
            System.IO.File.Copy(FicheroFirmado, FicheroDestino)
        Else
            Info = PKI_SOLDEREL.LeerFichFirmadoSinValidarFirmas(FicheroFirmado, FicheroDestino, Nothing, Nothing, True)
        End If
        ' AndAlso binds tighter than OrElse, so the zip is kept only when extraction was not
        ' requested and the type starts with one of the three prefixes; for "0000" files, Info is
        ' Nothing but is never read because the OrElse stops first.
        If ExtraerFicherosDelZip OrElse Path.GetFileName(FicheroFirmado).StartsWith("0000") OrElse
           Not Info.TipoFichBase.StartsWith("REGISTRO_ADMON_INTERTERRITORIALIDAD_") AndAlso
           Not Info.TipoFichBase.StartsWith("VISADO_ADMON_INTERTERRITORIAL") AndAlso
           Not Info.TipoFichBase.StartsWith("SOLICITUD_ADHESION_GMU") Then
            Dim extensiones As String = ".pdf"
            Dim Archiver As New ZipForge()
            Archiver.FileName = FicheroDestino
            Try
                Archiver.OpenArchive()
                Archiver.BaseDir = Path.GetDirectoryName(FicheroDestino)
                ' Only *.pdf entries are extracted, into the zip's folder; the zip is deleted in
                ' Finally even if extraction fails.
                Archiver.ExtractFiles("*" & extensiones)
                Archiver.CloseArchive()
            Finally
                Archiver.Dispose()
                System.IO.File.Delete(FicheroDestino)
            End Try
            ' For example, "X.fir" unpacks to "X.zip", and "X.pdf" is returned.
            Return IO.Path.ChangeExtension(FicheroDestino, extensiones)
        Else
            Return FicheroDestino
        End If
    End Function

    ''' <summary>
    ''' Decrypts the received .fvce (the stamped .fir, encrypted for the member) into the .fir beside it with the
    ''' member's certificates kept on this computer, checks it against the college file's HASH and extracts it
    ''' as ExtraeContenidoDeFicheroFir does.
    ''' </summary>
    Public Shared Sub ExtraeContenidoDeFicherofvce(bd As COASVDEntities, FicheroCifrado As String, fc As FicherosColegio)
        Dim FicheroFirmado As String = Path.ChangeExtension(FicheroCifrado, "fir")
        ' ToList loads the related certificates before filtering, because File.Exists cannot run
        ' inside the database query; only those with a "<CIF>_<CERT_ID>.bin" file under CERTS are
        ' kept.
        Dim DCs As DatosCertificado() = (From c In bd.certificadosrelacionados.ToList
                                         Where c.colegiadosrelacionados.NIFColegiadoHijo = Comun.NIFColegiado AndAlso
                                               File.Exists(Comun.cap.RutaDatos & "CERTS\" & c.CIF & "_" & c.CERT_ID & ".bin")
                                         Select ObtieneDC(c, True)).ToArray
        If DCs.Length = 0 Then Throw New TSException("No hay ningún certificado del colegiado con DNI " & Comun.NIFColegiado & " en este equipo.", "CERTIFICADO_NO_ENCONTRADO", Nothing)
        PKI_SOLDEREL.LeerFichEncriptado(FicheroCifrado, DCs, FicheroFirmado)
        ' On a mismatch, the decrypted .fir is deleted before throwing, so no unverified file is
        ' left behind.
        If PKI_SOLDEREL.CalcularHashSHA256(FicheroFirmado) <> fc.HASH Then
            File.Delete(FicheroFirmado)
            Throw New TSException("El fichero recibido no coincide con el del colegio", "ERROR.NO_COINCIDE_HASH", Nothing)
        End If
        ExtraeContenidoDeFicheroFir(FicheroFirmado, True)
    End Sub

    ''' <summary>
    ''' Returns the first byte of the SHA-1 of "SoldeRel" plus Cadena as two lowercase hex digits,
    ''' so results run from "00" to "ff"; ASCII encoding turns any non-ASCII character into '?'.
    ''' </summary>
    Friend Shared Function DigitoControlSOLDEREL(Cadena As String) As String
        Dim TextoEncoder As New System.Text.ASCIIEncoding
        Dim output As Byte()
        Dim HashTextoSOLDEREL As New SHA1CryptoServiceProvider
        output = HashTextoSOLDEREL.ComputeHash(TextoEncoder.GetBytes("SoldeRel" & Cadena))
        Return output(0).ToString("x2")
    End Function

    ''' <summary>
    ''' First argument of every service call: the type and the service's own time as ASCII
    ''' "tipo|yyyyMMddHHmmss", followed by the 20 bytes of the SHA-1 of "SoldeRel" and that text, hashed as
    ''' DigitoControlSOLDEREL does. The service recomputes the hash and refuses times that are not current.
    ''' </summary>
    Public Shared Function ObtieneAutenticador(Cliente As ServicioWCFSolderelExterno.WCFSolderelExternoClient, Tipo As Integer) As Byte()
        ' The time is taken from the service instead of the local clock, and the invariant culture
        ' keeps the digits fixed; for example, Tipo 1 gives "1|" followed by 14 digits.
        Dim Sello As Byte() = System.Text.Encoding.ASCII.GetBytes(Tipo.ToString & "|" & Cliente.ObtieneHora().ToString("yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture))
        Dim Hash As Byte() = New SHA1CryptoServiceProvider().ComputeHash(System.Text.Encoding.ASCII.GetBytes("SoldeRel").Concat(Sello).ToArray)
        ' The result is the stamp followed by the hash, so its length is the stamp's length plus
        ' 20.
        Return Sello.Concat(Hash).ToArray
    End Function

    ''' <summary>
    ''' Fills the acknowledgement PDF form, signs it with dcFirmante, wraps it in a signed file,
    ''' stores it as a new Ficheros row named "&lt;NRL&gt;.avr" and links it to fr with
    ''' FechaAcuseRecibo, all in one SaveChanges.
    ''' </summary>
    Private Shared Sub GeneraAcuseVisadoRecibido(bd As COASVDEntities, FicheroFirmadoDeshabilitado As String, fr As FicherosColegio, iffd As InfoFichFirmado, dcFirmante As DatosCertificado)
        ' Punto records the last step reached and is included in the rethrown message.
        Dim Punto As Integer = 0
        Try
            Dim campos As New Hashtable
            Dim Ahora As Date = bdCOASVD.Utilidades.AhoraSqlServer(bd)
            Punto = 1
            campos.Add("NombreFichero", IO.Path.GetFileName(FicheroFirmadoDeshabilitado))
            Dim HashDeshabilitado As String = PKI_SOLDEREL.CalcularHashSHA256fichDeshabilitado(FicheroFirmadoDeshabilitado, 378381993, True)
            Punto = 2
            campos.Add("HASH", HashDeshabilitado)
            campos.Add("FechaApertura", FechaEnCastellano(Ahora, HF.LetrasYNumeros))
            campos.Add("FechaDisposicion", FechaEnCastellano(iffd.FechaCreacion, HF.LetrasYNumeros))
            Punto = 3
            ' Last throws when fr has no requested rows; an empty FechaDescarga takes the local
            ' Now, while the other dates use the server time in Ahora.
            If fr.FicherosColegioSolicitados.Last.FechaDescarga Is Nothing Then
                fr.FicherosColegioSolicitados.Last.FechaDescarga = Now
            End If
            campos.Add("FechaDescarga", FechaEnCastellano(fr.FicherosColegioSolicitados.Last.FechaDescarga.Value, HF.LetrasYNumeros))
            campos.Add("Descripcion", fr.Documentos.Trabajos.DescripcionTrabajo)
            campos.Add("ClaseTrabajo", fr.Documentos.Trabajos.ClaseTrabajo)
            Punto = 4
            campos.Add("DescripcionFases", fr.Documentos.Trabajos.DescripcionFases)
            campos.Add("CodigoPostal", fr.Documentos.Trabajos.CodigoPostal)
            campos.Add("Provincia", fr.Documentos.Trabajos.Municipios.Provincias.Nombre)
            Punto = 5
            campos.Add("Poblacion", fr.Documentos.Trabajos.Municipios.Nombre)
            ' The address is the Enumeraciones3 description, a space and Domicilio.
            campos.Add("Direccion", fr.Documentos.Trabajos.Enumeraciones3.Descripcion & " " & fr.Documentos.Trabajos.Domicilio)
            Punto = 6
            Dim Fichero As String = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "pdf")
            Punto = 7
            ' The form is written to a temporary file only so that the creation-date property can
            ' be added; it is then read back into memory and the file is deleted.
            UtilsBArray.Array2Fichero(
                                      TSpdfUtils.pdf.RellenaFormularioPDF(My.Resources.AcuseVisadoRecibido, campos, True),
                                      "", Fichero, True)
            Punto = 8
            Dim Propiedades As New Hashtable
            Propiedades.Add("FECHA_CREACION_PDF", PKI_SOLDEREL.DateToString(Ahora))
            TSpdfUtils.pdf.AñadePropiedadesAPdf(Fichero, Propiedades)
            Punto = 9
            Dim ArrayFichero As Byte() = UtilsBArray.Fichero2Array(Fichero)
            Punto = 10
            IO.File.Delete(Fichero)
            Punto = 11
            Dim BloqueFirma As Byte() = Nothing
            ' Non-interactive signing lasts until Finally restores ModoInteractivo, whether or not
            ' signing succeeds.
            ModoInteractivo = False
            Dim DatosFirmante(0) As DatosFirmante
            DatosFirmante(0) = New DatosFirmante(dcFirmante, False, False, True)
            Punto = 12
            Dim Descripcion As String = "ACUSE DE TRABAJO VISADO POR SOLDEREL R.L.:" & fr.Documentos.NRL & " " & fr.Documentos.Trabajos.DescripcionTrabajo
            Punto = 13
            'NOTA: Introducida en el didáfono el 10/04/2021, ya que produce errores por NIF no validado
            DatosFirmante(0) = New DatosFirmante(dcFirmante, False, False, True)
            Punto = 14
            ' BloqueFirma is still Nothing here, so Firmar builds a block that holds dcFirmante's
            ' signature only.
            BloqueFirma = PKI_SOLDEREL.Firmar(ArrayFichero, "A.T.V.C. R.L.:" & fr.Documentos.NRL, Descripcion, DatosFirmante, EnlacePKI.dv(PoliticasCertEnum.FIR_ADMON_USO, Ahora, True), BloqueFirma)
            Punto = 15
            Dim listadll() As String = {System.AppDomain.CurrentDomain.BaseDirectory & "\ZipForge2003.dll"}
            Punto = 16
            ' Embeds the same zip library that FichsEntorno lists.
            Dim ficheroFirmado As Byte() = PKI_SOLDEREL.CrearFichFirmado(ArrayFichero, "ACUSE_DE_TRABAJO_VISADO_POR_SOLDEREL_1", BloqueFirma, listadll, Nothing,
                                                                       EnlacePKI.dv(PoliticasCertEnum.FIR_ADMON_USO, Ahora, True))
            ' First throws when no enumeration has the code TIPFIC.ACUSEDOCVIS.
            Dim idTipo As Integer = (From x In bd.Enumeraciones Where x.Codigo = "TIPFIC.ACUSEDOCVIS").First.idEnumeracion
            Punto = 17
            Dim Ficheros As bdCOASVD.Ficheros = New bdCOASVD.Ficheros() With {.Fichero = ficheroFirmado, .idTipo = idTipo, .FechaCreacion = Ahora, .NombreFichero = fr.Documentos.NRL & ".avr"}
            bd.AddToFicheros(Ficheros)
            Punto = 18
            fr.FechaAcuseRecibo = Ahora
            Punto = 19
            fr.Ficheros = Ficheros
            ' Saves the new Ficheros row, FechaAcuseRecibo, the link and any new FechaDescarga
            ' together.
            bd.SaveChanges()
        Catch ex As Exception
            Throw New Exception("Error en GeneraAcuseRecibo. Punto:" & Punto.ToString & " " & ex.Message, ex)
        Finally
            PKI_SOLDEREL.ModoInteractivo = True
        End Try
    End Sub

#End Region

End Class
