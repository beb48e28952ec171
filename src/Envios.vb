' Keeps a shared in-memory queue of document files for the current colegiado (Comun.NIFColegiado)
' and uploads them by FTP. Enviar opens the sending panel, fills or updates the queue from the
' database and starts a five-second DispatcherTimer. On each tick, EnviarFicherosPendientes starts
' TransmiteFich for every unpaused entry that is in progress or in error. TransmiteFich signs and
' encrypts the package, uploads it, compares the server's SHA-256 with the local hash through the
' web service, records the send and refreshes open panels through Refresca. CompruebaListoEnvio is
' a separate set of preconditions that throws TSException when a document may not be sent yet.
Imports bdCOASVD
Imports DevExpress.Xpf.Docking
Imports FluentFTP
Imports PKICOAS
Imports System.IO
Imports System.Windows.Threading
Imports System.ServiceModel

Public Class Envios
    ''' <summary>
    ''' The queue lives across calls to Enviar, and entries are matched by idFichero, so repeated
    ''' calls update existing entries instead of duplicating them.
    ''' </summary>
    Friend Shared FicherosEnvios As List(Of FicheroEnvio)

    ''' <summary>
    ''' Created once by the first Enviar call. Later calls reuse the same timer.
    ''' </summary>
    Shared dt As DispatcherTimer

    ''' <summary>
    ''' Runs on the dispatcher thread. Entries in the Enviando state are not matched, so an upload
    ''' that is still running is not started again on the next tick.
    ''' </summary>
    Private Shared Sub dt_tick(sender As Object, e As EventArgs)
        Try
            If FicherosEnvios IsNot Nothing AndAlso FicherosEnvios.Any(Function(x) x.Pausado = False And (x.Estado = bdCOASVD.Estados.EstadoEnvio.EnCurso Or x.Estado = bdCOASVD.Estados.EstadoEnvio.ConError)) Then
                Envios.EnviarFicherosPendientes(False)
            End If

        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the ucEnvios panel, then synchronises the queue with two database queries before
    ''' saving, so the state changes made in the second loop are persisted in a single SaveChanges.
    ''' </summary>
    Friend Shared Sub Enviar(VentanaInicio As dxwInicio)

        Try

            Dim ucEnvios As New ucEnvios
            tsWPF.ApLineas.AbrirUcL(ucEnvios, VentanaInicio.grupodoc, dcfg, dcn, 1, dsc, "ucEnvios")

            If FicherosEnvios Is Nothing Then FicherosEnvios = New List(Of FicheroEnvio)

            Dim cn1 As COASVDEntities = Utilidades.NuevaConexion(Utilidades.bdSOLDEREL)
            ' Only files of documents in which the colegiado takes part count, and only those
            ' Aprobado (ready to send) or ComunicadoColegio (already handed to the queue).
            Dim FicherosComp As List(Of FicherosColegiados) = cn1.FicherosColegiados.Where(Function(fp) fp.Documentos.ArqInter.Any(Function(x) x.Colegiados.NIF = Comun.NIFColegiado) _
                                                                                                                And (fp.idEstado = Estados.EstadosFicheros.Aprobado Or fp.idEstado = Estados.EstadosFicheros.ComunicadoColegio)).ToList
            If FicherosEnvios Is Nothing Then FicherosEnvios = New List(Of FicheroEnvio)
            For Each f As FicherosColegiados In FicherosComp
                ' The .zip package decides whether a ComunicadoColegio file can still be sent. For
                ' file number 7 the base name is NRL & "_007". PadLeft only pads, so 1234 stays
                ' "1234".
                Dim rutaficheroenviar As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & f.Documentos.NRL & "_" & f.NumeroFichero.ToString.PadLeft(3, "0"c) & ".zip"

                ' An entry already in the queue keeps its progress, error count and hash. Only its
                ' Estado is recalculated below.
                Dim New_Fichero_Envio As FicheroEnvio = FicherosEnvios.FirstOrDefault(Function(x) x.idFichero = f.idFicheroColegiado)
                If New_Fichero_Envio Is Nothing Then
                    New_Fichero_Envio = New FicheroEnvio
                    With New_Fichero_Envio
                        .idFichero = f.idFicheroColegiado
                        .TipoDocumento = f.Documentos.TiposDocumentos.Descripcion
                        .CodigoTipoDocumento = f.Documentos.TiposDocumentos.Codigo
                        .Progreso = 0
                        .Direccion = f.Documentos.Trabajos.Domicilio
                        If f.Documentos.Trabajos.Municipios IsNot Nothing Then
                            .Municipio = f.Documentos.Trabajos.Municipios.Nombre & " (" & f.Documentos.Trabajos.Municipios.Provincias.Nombre & ")"
                        End If
                        .ClaseTrabajo = f.Documentos.Trabajos.ClaseTrabajo
                        .DescripcionTrabajo = f.Documentos.Trabajos.DescripcionTrabajo

                        .NRL = f.Documentos.NRL
                        .NombreFicheroBaseEnvio = f.Documentos.NRL & "_" & f.NumeroFichero.ToString.PadLeft(3, "0"c)

                        ' The .fco is the encrypted file that is uploaded. Its hash is taken only
                        ' if the file exists now, otherwise Hash stays unset.
                        .FicheroAEnviar = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & .NombreFicheroBaseEnvio & ".fco"
                        If File.Exists(.FicheroAEnviar) Then
                            .Hash = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(.FicheroAEnviar)
                        End If

                    End With
                    FicherosEnvios.Add(New_Fichero_Envio)
                End If
                ' Aprobado files wait as Pendiente, which the timer ignores. Communicated files
                ' resume (EnCurso) if their .zip is still on disk and become Obsoleto otherwise.
                If f.idEstado = Estados.EstadosFicheros.Aprobado Then
                    New_Fichero_Envio.Estado = Estados.EstadoEnvio.Pendiente
                Else
                    If File.Exists(rutaficheroenviar) Then
                        New_Fichero_Envio.Estado = Estados.EstadoEnvio.EnCurso
                    Else
                        New_Fichero_Envio.Estado = Estados.EstadoEnvio.Obsoleto
                    End If
                End If

            Next

            ' Signed documents are promoted here: their newest file and the document itself both
            ' move to ComunicadoColegio.
            Dim docs As List(Of Documentos) = cn1.Documentos.Where(Function(x) x.idEstado = Estados.EstadosDocumento.Firmado And x.ArqInter.Any(Function(y) y.Colegiados.NIF = Comun.NIFColegiado)).ToList
            For Each d In docs
                ' Last throws if a signed document has no files. The outer Catch then logs the
                ' error, and SaveChanges is skipped for the whole batch.
                Dim FichTrans = d.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last
                FichTrans.idEstado = Estados.EstadosFicheros.ComunicadoColegio
                d.idEstado = Estados.EstadosDocumento.ComunicadoColegio
                ' A file already in the list is resumed rather than added again. Otherwise a new
                ' entry is added only when the list already holds a file with the same NRL.
                If FicherosEnvios.Any(Function(z) z.idFichero = FichTrans.idFicheroColegiado) Then
                    FicherosEnvios.First(Function(z) z.idFichero = FichTrans.idFicheroColegiado).Estado = Estados.EstadoEnvio.EnCurso
                ElseIf FicherosEnvios.Any(Function(z) z.NRL = d.NRL) Then 'Para este trabajo hay algun fichero añadido al UC de Envios.
                    Dim New_Fichero_Envio As New FicheroEnvio
                    With New_Fichero_Envio
                        .idFichero = FichTrans.idFicheroColegiado
                        .TipoDocumento = FichTrans.Documentos.TiposDocumentos.Descripcion
                        .CodigoTipoDocumento = FichTrans.Documentos.TiposDocumentos.Codigo
                        .Progreso = 0
                        .Direccion = FichTrans.Documentos.Trabajos.Domicilio
                        If FichTrans.Documentos.Trabajos.Municipios IsNot Nothing Then
                            .Municipio = FichTrans.Documentos.Trabajos.Municipios.Nombre & " (" & FichTrans.Documentos.Trabajos.Municipios.Provincias.Nombre & ")"
                        End If
                        .ClaseTrabajo = FichTrans.Documentos.Trabajos.ClaseTrabajo
                        .DescripcionTrabajo = FichTrans.Documentos.Trabajos.DescripcionTrabajo

                        .NRL = FichTrans.Documentos.NRL
                        .NombreFicheroBaseEnvio = FichTrans.Documentos.NRL & "_" & FichTrans.NumeroFichero.ToString.PadLeft(3, "0"c)
                        ' Entries added here start as EnCurso straight away, so the next timer
                        ' tick uploads them without a further Enviar call.
                        .Estado = Estados.EstadoEnvio.EnCurso

                        .FicheroAEnviar = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & .NombreFicheroBaseEnvio & ".fco"
                        If File.Exists(.FicheroAEnviar) Then
                            .Hash = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(.FicheroAEnviar)
                        End If

                    End With
                    FicherosEnvios.Add(New_Fichero_Envio)
                End If
            Next

            ' Persists the ComunicadoColegio promotions. A document skipped in the loop above is
            ' picked up by the first query on a later Enviar call, because its state now matches.
            cn1.SaveChanges()

            ' The timer is shared, so only the first successful Enviar creates it and hooks
            ' dt_tick.
            If dt Is Nothing Then
                dt = New DispatcherTimer
                dt.Interval = TimeSpan.FromMilliseconds(5000)
                AddHandler dt.Tick, AddressOf Envios.dt_tick
                dt.Start()
            End If
        Catch ex As Exception
            Comun.Anadelogtxt(ex.Message, Comun.cap.RutaDatos & "Enviar.log")
        End Try

    End Sub
    ''' <summary>
    ''' With IncluirPausados True, paused entries are also retried whatever their Estado. Otherwise
    ''' only unpaused EnCurso or ConError entries are retried.
    ''' </summary>
    Friend Shared Sub EnviarFicherosPendientes(IncluirPausados As Boolean)
        Try
            If FicherosEnvios Is Nothing Then FicherosEnvios = New List(Of FicheroEnvio)
            Dim Pendientes As IEnumerable(Of FicheroEnvio)
            If IncluirPausados = True Then
                Pendientes = FicherosEnvios.Where(Function(x) x.Pausado Or x.Estado = Estados.EstadoEnvio.EnCurso Or x.Estado = Estados.EstadoEnvio.ConError)
            Else
                Pendientes = FicherosEnvios.Where(Function(x) x.Pausado = False And (x.Estado = Estados.EstadoEnvio.EnCurso Or x.Estado = Estados.EstadoEnvio.ConError))
            End If
            ' TransmiteFich is an Async Sub, so each call returns at its first Await and the loop
            ' starts the uploads concurrently without waiting for them.
            For Each f As FicheroEnvio In Pendientes
                Try
                    ' Clearing Pausado lets the timer pick the entry up again if this attempt
                    ' fails without reaching ten errors.
                    f.Pausado = False
                    f.DescripcionError = ""
                    TransmiteFich(f)
                Catch ex As Exception
                    ErrorNoControlado("EnviarFicherosPendientes", ex)

                End Try
            Next

        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes every open document panel that shows this document, its work or the
    ''' Visado/Registro lists, so they show the new states after a send.
    ''' </summary>
    Private Shared Sub Refresca(doc As Documentos)
        Try

            Dim idDocumento As String = doc.idDocumento.ToString
            Dim IdTrabajo As String = doc.idTrabajo.ToString
            ' Tags are compared as whole strings, for example "ucTrabajo.15" for idTrabajo 15.
            Dim tags() As String = {"ucTrabajo." & IdTrabajo, "ucDocumento." & idDocumento, "Documento." & idDocumento, "TrabajosVisado", "TrabajosRegistro"}
            Dim LayoutIniciales As List(Of DocumentPanel) = dxwIni.grupodoc.Items.Where(Function(p) p.Tag IsNot Nothing AndAlso tags.Contains(p.Tag)).Cast(Of DocumentPanel).ToList

            For Each p In LayoutIniciales
                ' Each container type exposes its application object under a different member, so
                ' the type decides which one gets RefrescaUC.
                Select Case p.Content.GetType
                    Case GetType(tsWPF.ContenedorAplicacion)
                        Dim Contenedor As tsWPF.ContenedorAplicacion = p.Content
                        Contenedor._Aplicacion.RefrescaUC(True, True)
                    Case GetType(tsWPF.ContenedorCabLin)
                        Dim ContenedorCab As tsWPF.ContenedorCabLin = p.Content
                        ContenedorCab.Aplicacion.RefrescaUC(True, True)
                    Case GetType(tsWPF.ContenedorLineas)
                        Dim ContenedorCab As tsWPF.ContenedorLineas = p.Content
                        ContenedorCab.apLinea.RefrescaUC(True, True)
                End Select
            Next
        Catch ex As Exception
            Debug.WriteLine(ex.Message(), ex)
        End Try

    End Sub
    ''' <summary>
    ''' Each failed rule throws TSException with a user message. The ERROR_COMUN or PORCENTAJES_A_0
    ''' code lets callers tell the two kinds apart. Percentages may be copied into ra.ArqInter but
    ''' are not saved here.
    ''' </summary>
    Friend Shared Sub CompruebaListoEnvio(BD As COASVDEntities, ra As Documentos)
        ' First throws if no enumeration has the code TIPTRA.VISADO.
        Dim idEnumEncargo As Integer = BD.Enumeraciones.First(Function(x) x.Codigo = "TIPTRA.VISADO").idEnumeracion

        ' Codes are lowercased before comparing, so the literals must stay lowercase for the match
        ' to work.
        If Not ra.Trabajos.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso (x.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or x.TiposDocumentos.Codigo.ToLower = "solicitud de registro")) _
        Then Throw New TSException("Antes de enviar este documento debe rellenar y enviar la comunicación de encargo / solicitud de registro", "ERROR_COMUN")

        Dim docs As List(Of Documentos) = ra.Trabajos.Documentos.ToList
        ' Keeps the encargo/solicitud documents of the work that are not in a final state (sent,
        ' rejected, approved, conforme, tratado).
        Dim tiposenvio = docs.Where(Function(x) x.idTipoDocumento IsNot Nothing AndAlso (Not (x.idEstado = Estados.EstadosDocumento.DocumentoEnviado Or
        x.idEstado = Estados.EstadosDocumento.Rechazado Or x.idEstado = Estados.EstadosDocumento.Aprobado Or
        x.idEstado = Estados.EstadosDocumento.ConformeSinLegalizacion Or x.idEstado = Estados.EstadosDocumento.ConformeLegalizado Or x.idEstado = Estados.EstadosDocumento.TratadoColegio) _
        And (x.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or x.TiposDocumentos.Codigo.ToLower = "solicitud de registro"))).ToList
        Dim ComEncargoEnviados = tiposenvio.Where(Function(x) x.FicherosColegiados.Any(Function(y) y.FechaEnvio.HasValue)).ToList

        ' Every such open document needs at least one file with a FechaEnvio. For example, 2 open
        ' documents with only 1 sent gives 2 <> 1, and the send is refused.
        If tiposenvio.Any And tiposenvio.Count <> ComEncargoEnviados.Count Then
            Throw New TSException("Antes de enviar este documento debe enviar la comunicación de encargo / solicitud de registro", "ERROR_COMUN")
        End If
        If ra.idTipoDocumento Is Nothing Then
            Throw New TSException("Es obligatorio que se rellene el tipo de documento.", "ERROR_COMUN")
        End If

        ' A health-and-safety ("SALUD") document with execution-project participation requires a
        ' project document in the work that has itself been sent.
        If ra.ArqInter.Any(Function(x) x.PorcentajePEJECUCION > 0) And ra.TiposDocumentos.Descripcion.ToUpper.Contains("SALUD") Then
            If ra.Trabajos.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso (x.DescripcionFaseUnica = "EXPEDIENTE DE LEGALIZACIÓN / PROYECTO" OrElse x.TiposDocumentos.Descripcion.ToUpper.Contains("PROYECTO DE EJECUCIÓN") OrElse x.TiposDocumentos.Descripcion.ToUpper.Contains("PROYECTO BÁSICO Y DE EJECUCIÓN"))) Then
                ' The empty Then branch is the passing case. Only the Else throws.
                If ra.Trabajos.Documentos.Any(Function(x) If(x.idTipoDocumento IsNot Nothing, (x.DescripcionFaseUnica = "EXPEDIENTE DE LEGALIZACIÓN / PROYECTO" Or x.TiposDocumentos.Descripcion.ToUpper.Contains("PROYECTO DE EJECUCIÓN") Or x.TiposDocumentos.Descripcion.ToUpper.Contains("PROYECTO BÁSICO Y DE EJECUCIÓN")) AndAlso x.FicherosColegiados.Any(Function(y) y.FechaEnvio.HasValue), False)) Then
                Else Throw New TSException("Antes debe enviar el proyecto de ejecución o el básico y de ejecución", "ERROR_COMUN")
                End If

            Else
                Throw New TSException("Antes debe enviar el proyecto de ejecución o el básico y de ejecución", "ERROR_COMUN")
            End If
        End If


        ' Applies only to works whose actuation type is the VISADO enumeration, when some
        ' participant has every percentage at zero.
        If ra.ArqInter.Any(Function(x) (x.Documentos.Trabajos.idTipoActuacion = idEnumEncargo) And (x.PorcentajeCOOSS = 0) And (x.PorcentajeDIREEJEC = 0) And (x.PorcentajeDIREOBRA = 0) And (x.PorcentajeESSEBSS = 0) And (x.PorcentajeFUNICA = 0) And (x.PorcentajePBASICO = 0) And (x.PorcentajePEJECUCION = 0) And (x.PorcentajePROYECTO = 0)) Then
            ' Newest first by idDocumento, so First below takes the most recent encargo/solicitud
            ' document of the work that has an NRL.
            Dim listDobc As List(Of Documentos) = BD.Documentos.Where(Function(d) d.NRL IsNot Nothing And d.idTrabajo = ra.idTrabajo And
                                                       (d.idTipoDocumento.HasValue AndAlso (d.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or d.TiposDocumentos.Codigo.ToLower = "solicitud de registro"))).OrderByDescending(Function(x) x.idDocumento).ToList

            If listDobc.Count = 0 Then
                Throw New TSException("No se han definido porcentajes de intervención para este trabajo en el documento" + ra.NRL, "PORCENTAJES_A_0")
            End If

            Dim doc As Documentos = listDobc.First

            For Each arq As ArqInter In ra.ArqInter
                ' First throws if a participant of ra is missing from that encargo document. The
                ' exception reaches the caller as it is, not as a TSException.
                Dim arqDoc As ArqInter = doc.ArqInter.First(Function(y) y.idColegiado = arq.idColegiado)
                arq.PorcentajeCOOSS = arqDoc.PorcentajeCOOSS
                arq.PorcentajeDIREEJEC = arqDoc.PorcentajeDIREEJEC
                arq.PorcentajeDIREOBRA = arqDoc.PorcentajeDIREOBRA
                arq.PorcentajeESSEBSS = arqDoc.PorcentajeESSEBSS
                arq.PorcentajeFUNICA = arqDoc.PorcentajeFUNICA
                arq.PorcentajePBASICO = arqDoc.PorcentajePBASICO
                arq.PorcentajePEJECUCION = arqDoc.PorcentajePEJECUCION
                arq.PorcentajePROYECTO = arqDoc.PorcentajePROYECTO
            Next
            ' Checked again after copying, because the encargo document itself may carry zero
            ' percentages.
            If ra.ArqInter.Any(Function(x) (x.Documentos.Trabajos.idTipoActuacion = idEnumEncargo) And (x.PorcentajeCOOSS = 0) And (x.PorcentajeDIREEJEC = 0) And (x.PorcentajeDIREOBRA = 0) And (x.PorcentajeESSEBSS = 0) And (x.PorcentajeFUNICA = 0) And (x.PorcentajePBASICO = 0) And (x.PorcentajePEJECUCION = 0) And (x.PorcentajePROYECTO = 0)) Then

                Throw New TSException("No se han definido porcentajes de intervención para este trabajo en el documento " + ra.NRL, "PORCENTAJES_A_0")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Drives one upload from start to finish. Estado is set to Enviando synchronously, before the
    ''' first Await, which keeps the timer from starting the same entry twice.
    ''' </summary>
    Public Shared Async Sub TransmiteFich(fich As FicheroEnvio)
        Dim FicheroEnv As FicheroEnvio = fich


        ' A fresh token source for each attempt. Cancelling it marks the upload task as canceled,
        ' and the error handling below then leaves Estado untouched.
        FicheroEnv.Cancelar = New Threading.CancellationTokenSource
        FicheroEnv.Progreso = 0
        FicheroEnv.Estado = Estados.EstadoEnvio.Enviando
        FicheroEnv.DescripcionError = ""
        Dim client As AsyncFtpClient = Nothing

        Dim ts As Task(Of FluentFTP.FtpStatus) = Nothing
        Try
            'Conexión Servidor FTP
            client = Comun.ConfiguraAsyncFluentFTP()

            Dim cn1 As COASVDEntities = Utilidades.NuevaConexion(Utilidades.bdSOLDEREL)
            Dim fc As FicherosColegiados = cn1.FicherosColegiados.First(Function(x) x.idFicheroColegiado = FicheroEnv.idFichero)
            ' Marks the document as being sent before signing, so panels refreshed meanwhile show
            ' it in transit.
            fc.Documentos.idEstado = Estados.EstadosDocumento.DocumentoEnEnvio
            cn1.SaveChanges()

            'Firma Electrónica y Encriptación de los ficheros zip
            Dim ficheroaFirmar As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & FicheroEnv.NombreFicheroBaseEnvio & ".fir"
            Dim ficheroaEncriptar As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & FicheroEnv.NombreFicheroBaseEnvio & ".zip"
            Dim ficheroEncriptado As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & FicheroEnv.NombreFicheroBaseEnvio & ".fco"
            ' Builds the .fir and .fco files from the .zip package. The .fco is the file that is
            ' uploaded.
            EnlacePKI.FirmayEncriptafichero(FicheroEnv, ficheroaEncriptar, ficheroaFirmar, ficheroEncriptado)

            ' The send time is taken before the upload starts, not when it finishes.
            Dim FechaEnvio As Date = Now

            Await client.Connect(FicheroEnv.Cancelar.Token)


            ' Progress(Of T) posts each report to the synchronisation context that is current when
            ' it is created.
            Dim Progreso As New Progress(Of FtpProgress)(Sub(p) FicheroEnv.Progreso = p.Progress)

            ' After a hash mismatch or ten errors, the remote file is overwritten and the error
            ' count restarts at 0. Otherwise the upload resumes from the remote file's size.
            If FicheroEnv.Reiniciar = True Then
                FicheroEnv.NumerosErrores = 0
                FicheroEnv.Reiniciar = False
                ts = client.UploadFile(FicheroEnv.FicheroAEnviar, Path.GetFileName(FicheroEnv.FicheroAEnviar), FtpRemoteExists.Overwrite, False, FtpVerify.None, Progreso, FicheroEnv.Cancelar.Token)
            Else
                ts = client.UploadFile(FicheroEnv.FicheroAEnviar, Path.GetFileName(FicheroEnv.FicheroAEnviar), FtpRemoteExists.ResumeNoCheck, False, FtpVerify.None, Progreso, FicheroEnv.Cancelar.Token)
            End If

            Await ts

            ' A status other than Success or Skipped still counts as complete when progress
            ' reached 100. Without cancellation, anything else is an error.
            If (ts.Result = FtpStatus.Success) Or (ts.Result = FtpStatus.Skipped) Then
                FicheroEnv.Estado = Estados.EstadoEnvio.Completado
            Else
                If Not ts.IsCanceled Then
                    If FicheroEnv.Progreso = 100 Then
                        FicheroEnv.Estado = Estados.EstadoEnvio.Completado
                    Else
                        FicheroEnv.Estado = Estados.EstadoEnvio.ConError
                    End If
                End If
            End If
            'Actualice datos BD con el comunicado de Envío
            If FicheroEnv.Estado = Estados.EstadoEnvio.Completado Then
                Try
                    'Llamada Servicio pedir Autenticador
                    Dim WCFSolderelExternoClient As ServicioWCFSolderelExterno.WCFSolderelExternoClient = Comun.ObtieneWCFSolderelExterno()
                    ' The server's SHA-256 of the uploaded file is compared with the local Hash. A
                    ' mismatch forces an Overwrite upload on the next attempt.
                    Dim AutenticadorTRA As Byte() = EnlacePKI.ObtieneAutenticador(WCFSolderelExternoClient, 6)
                    Dim hashws As String = WCFSolderelExternoClient.SHA256Fichero(AutenticadorTRA, Comun.NIFColegiado, Path.GetFileName(FicheroEnv.FicheroAEnviar))
                    If FicheroEnv.Hash <> hashws Then
                        FicheroEnv.Estado = Estados.EstadoEnvio.ConError
                        FicheroEnv.Reiniciar = True
                        FicheroEnv.DescripcionError = "No Coincide el Hash"
                    End If


                Catch ex As Exception
                    FicheroEnv.Estado = Estados.EstadoEnvio.ConError
                    FicheroEnv.DescripcionError = ex.Message
                End Try


                ' The database is updated only after the hash check passes, so a bad upload never
                ' gets a FechaEnvio.
                If FicheroEnv.Estado = Estados.EstadoEnvio.Completado Then
                    fc.Documentos.idEstado = Estados.EstadosDocumento.TratadoColegio
                    fc.idEstado = Estados.EstadosFicheros.Enviado
                    fc.FechaEnvio = FechaEnvio
                    fc.MedioEnvio = "FTP"
                    fc.idColegiadoEnviador = Comun.idColegiado
                    cn1.SaveChanges()
                End If
            End If
            ' After ten failed attempts the entry is paused and the timer stops retrying it.
            ' EnviarFicherosPendientes(True) brings it back.
            If FicheroEnv.Estado = Estados.EstadoEnvio.ConError Then
                FicheroEnv.NumerosErrores += 1
                If FicheroEnv.NumerosErrores >= 10 Then
                    FicheroEnv.Reiniciar = True
                    FicheroEnv.Pausado = True
                End If
            End If

            ' Runs for both success and failure states, since only exceptions skip it. Refresca
            ' then reloads the panels for the document.
            Await client.Disconnect()

            Await client.DisposeAsync()
            Envios.Refresca(fc.Documentos)

        Catch ex As Exception
            Comun.LogErrores("Envios.TransmiteFich", ex)

            ' The tasks are started but not awaited, so failures while disconnecting do not
            ' replace the original error.
            Try
                Dim dt1 As Task = client.Disconnect()
                Dim dt2 As Task = client.DisposeAsync()

            Catch ex2 As Exception

            End Try
            ' A canceled upload keeps its current Estado and error count. An exception before the
            ' upload started (ts Nothing) counts as an error like a failed upload.
            If ts Is Nothing OrElse Not ts.IsCanceled Then
                FicheroEnv.Estado = Estados.EstadoEnvio.ConError
                FicheroEnv.DescripcionError = ex.Message
                FicheroEnv.NumerosErrores += 1
                If FicheroEnv.NumerosErrores >= 10 Then
                    FicheroEnv.Reiniciar = True
                    FicheroEnv.Pausado = True
                End If
            End If

        End Try


    End Sub
End Class
