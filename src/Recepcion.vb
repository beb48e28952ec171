' Keeps a shared list of files that the college has queued for the current member, and downloads
' them by FTP in the background. Recibir refreshes that list from the database, can open the
' ucRecepcion panel, and starts a DispatcherTimer. Each timer tick calls
' RecibirFicherosPendientes, which refreshes the list when it is stale and starts a download for
' every pending or failed entry. RecibeFich writes each download to a ".tmp" file and checks its
' SHA-256 against the value returned by the external WCF service. Only after that check does it
' move the file into place and stamp FechaDescarga, so later refreshes no longer load that row.
' Two Boolean guards keep a refresh or a receive pass from starting while another one is running.
Imports SolderelCrypt
Imports bdCOASVD
Imports System.Data.Entity
Imports System.IO
Imports Microsoft.VisualBasic.ApplicationServices
Imports FluentFTP
Imports System.IO.Compression
Imports PelroNix.ServicioWCFSolderelExterno
Imports System.Threading
Imports System.Windows
Imports DevExpress.Xpf.Core

Public Class Recepcion
    Public Enum EstadoRecepcion
        PREPARANDO_LA_DESCARGA
        PENDIENTE_RECEPCION
        RECIBIENDO
        RECIBIDO
        ERROR_EN_LA_RECEPCION
        CANCELADO
    End Enum
    ''' <summary>
    ''' Turns a state into the label shown to the user; CANCELADO has no case of its own, so it
    ''' falls to Else and shows the enum name.
    ''' </summary>
    Friend Shared Function EstableceEtiquetaOperacionActual(Estado As EstadoRecepcion) As String
        Select Case Estado
            Case EstadoRecepcion.PREPARANDO_LA_DESCARGA
                Return "Estado de la Recepción: Pendiente de disponibilidad por parte de los servidores del colegio"
            Case EstadoRecepcion.ERROR_EN_LA_RECEPCION
                Return "Estado de la Recepción: Error en la recepción"
            Case EstadoRecepcion.PENDIENTE_RECEPCION
                Return "Estado de la Recepción: Pendiente de recepción"
            Case EstadoRecepcion.RECIBIDO
                Return "Estado de la Recepción: Fichero recibido"
            Case EstadoRecepcion.RECIBIENDO
                Return "Estado de la Recepción: Recibiendo"
            Case Else
                Return "Estado de la Recepción: " & Estado.ToString
        End Select

    End Function
    ''' <summary>
    ''' Created on first use and never cleared. Entries are matched on idFichero,
    ''' EsFicheroDeColegiado and idFicheroSolicitado, so a refresh updates Estado on an existing
    ''' entry and keeps its Progreso, Pausado, NumerosErrores and Reiniciar.
    ''' </summary>
    Friend Shared FicherosARecibir As List(Of FicheroRecepcion)

    ''' <summary>
    ''' With Inicio set, the panel opens only if some file is PENDIENTE_RECEPCION and the user
    ''' answers Yes. Without Inicio, it opens whenever a window is given. The timer is replaced only
    ''' when it is missing or stopped, so repeated calls never run two timers.
    ''' </summary>
    Friend Shared Sub Recibir(VentanaInicio As dxwInicio, Inicio As Boolean)
        Try
            'Iniciar nueva ventana con la descarga de ficheros
            ActualizaFicherosPendientesDeRecibir()
            Dim AbrirVentana As Boolean = True

            If Inicio Then
                ' Only files that are ready to download count here; files still being prepared or
                ' in error do not trigger the question.
                If FicherosARecibir.Where(Function(x) x.Estado = Recepcion.EstadoRecepcion.PENDIENTE_RECEPCION).Count > 0 Then
                    If DevExpress.Xpf.Core.DXMessageBox.Show("Existen ficheros pendientes de recibir, ¿quiere ver el proceso de descarga?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                        AbrirVentana = True
                    Else
                        AbrirVentana = False
                    End If
                Else
                    AbrirVentana = False
                End If
            End If
            If AbrirVentana And VentanaInicio IsNot Nothing Then
                Dim ucR As New ucRecepcion
                tsWPF.ApLineas.AbrirUcL(ucR, VentanaInicio.grupodoc, dcfg, dcn, 1, dsc, "ucRecepcion", False, Nothing, Nothing, Nothing, Nothing)
            End If

            ' A new instance assigned to the WithEvents field is wired to dt_tick by its Handles
            ' clause. The short first interval makes the first receive pass start almost at once.
            If dt Is Nothing OrElse Not dt.IsEnabled Then
                dt = New Windows.Threading.DispatcherTimer
                dt.Interval = TimeSpan.FromMilliseconds(200)
                dt.Start()
            End If
        Catch ex As Exception
            Anadelogtxt("Recepcion.Recibir " & ex.Message & " --- " & ex.StackTrace, cap.RutaDatos & "ErroresFTP.log")
        End Try
    End Sub
    ''' <summary>
    ''' Set while a refresh runs, so that a call arriving during a refresh returns without doing
    ''' anything.
    ''' </summary>
    Private Shared ActualizandoFicherosPendientes As Boolean
    ''' <summary>
    ''' Set at the start of each refresh. RecibirFicherosPendientes reads it to refresh at most
    ''' about once every 60 seconds.
    ''' </summary>
    Private Shared FechaUltimaActualizacionFicherosPendientes As Nullable(Of DateTime)

    Friend Shared Sub ActualizaFicherosPendientesDeRecibir()
        If Not ActualizandoFicherosPendientes Then
            Try
                ActualizandoFicherosPendientes = True
                ' Stamped before the queries, so a refresh that fails still counts as recent for
                ' the 60-second check.
                FechaUltimaActualizacionFicherosPendientes = Now

                Dim Db = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
                ' First throws if the member row is missing. The outer Catch logs it, and the
                ' guard is still cleared afterwards.
                Dim NIF As String = (From x In Db.Colegiados Where x.idColegiado = idColegiado).First.NIF
                ' Loads only requests that are not downloaded, not cancelled and linked to a
                ' college file.
                Dim FCS = (From x In Db.FicherosColegioSolicitados Where x.idColegiado = idColegiado AndAlso x.FechaDescarga.HasValue = False AndAlso x.FechaCancelacion.HasValue = False AndAlso x.idFicheroColegio.HasValue).ToList()
                Dim FCS2 As New List(Of FicherosColegioSolicitados)
                For Each FcRef In FCS
                    Dim Fc = FcRef.FicherosColegio
                    ' Invoices and payment notices are kept if their name contains the member's
                    ' NIF. Otherwise they are kept only if no other participant's NIF appears in
                    ' the name. Example: member NIF A, file name containing NIF B of another
                    ' participant, so the file is skipped.
                    If Fc.Enumeraciones.Codigo = "TFCOAS.FRA" Or Fc.Enumeraciones.Codigo = "TFCOAS.AC" Then

                        If Fc.NombreFichero.Contains(NIF) Then
                            FCS2.Add(FcRef)
                        Else
                            Dim ArrColegiadosNIFstr = (From x In Fc.Documentos.ArqInter Where x.Colegiados.NIF <> NIF Select NIFOtro = x.Colegiados.NIF).ToList()
                            Dim EsUnico = True
                            For Each NIFcent In ArrColegiadosNIFstr
                                If Fc.NombreFichero.Contains(NIFcent) Then
                                    EsUnico = False
                                    Exit For
                                End If
                            Next
                            If EsUnico Then FCS2.Add(FcRef)
                        End If
                    Else
                        FCS2.Add(FcRef)
                    End If

                Next

                If FicherosARecibir Is Nothing Then FicherosARecibir = New List(Of FicheroRecepcion)
                For Each FcsRef In FCS2
                    ' A request already in the list is reused here, so only its state is
                    ' recomputed below.
                    Dim fr = FicherosARecibir.FirstOrDefault(Function(x) x.idFichero = FcsRef.idFicheroColegio AndAlso x.EsFicheroDeColegiado = False AndAlso x.idFicheroSolicitado = FcsRef.idFicheroSolicitado AndAlso FcsRef.FicherosColegio IsNot Nothing)
                    If fr Is Nothing Then

                        ' TipoDocumento falls back to "DESCONOCIDO" when the document has no type.
                        fr = New FicheroRecepcion With {.idFichero = FcsRef.idFicheroColegio, .idFicheroSolicitado = FcsRef.idFicheroSolicitado, .NombreFichero = FcsRef.FicherosColegio.NombreFichero, .TipoDocumento = If(FcsRef.FicherosColegio.Documentos.TiposDocumentos IsNot Nothing, FcsRef.FicherosColegio.Documentos.TiposDocumentos.Descripcion, "DESCONOCIDO")}
                        fr.TipoFichero = FcsRef.FicherosColegio.Enumeraciones.Descripcion
                        fr.Progreso = 0
                        fr.Direccion = FcsRef.FicherosColegio.Documentos.Trabajos.Domicilio
                        ' Builds "Municipality (Province)", or an empty string when the work has
                        ' no municipality.
                        fr.Municipio = If(FcsRef.FicherosColegio.Documentos.Trabajos.Municipios Is Nothing, "", FcsRef.FicherosColegio.Documentos.Trabajos.Municipios.Nombre & " (" & FcsRef.FicherosColegio.Documentos.Trabajos.Municipios.Provincias.Nombre & ")")

                        fr.ClaseTrabajo = FcsRef.FicherosColegio.Documentos.Trabajos.ClaseTrabajo
                        fr.DescripcionTrabajo = FcsRef.FicherosColegio.Documentos.Trabajos.DescripcionTrabajo
                        fr.NRL = FcsRef.FicherosColegio.Documentos.NRL

                        ' Looks up the type code for this file; First throws if no enumeration row
                        ' matches.
                        Dim TipoFichero = (From x In Db.Enumeraciones Where x.idEnumeracion = FcsRef.FicherosColegio.idTipoFichero Select x.Codigo).First
                        fr.EsFicheroDeColegiado = False
                        ' The type code picks the remote folder, the local folder and the
                        ' extension. Example: a DOCVIS file named X downloads "PAGADOS/X.fvce"
                        ' into RutaDatos & "DOCUMENTOS_SOLDEREL\X.fvce". An unknown type throws,
                        ' which ends this whole refresh, and any requests after it are left
                        ' unprocessed.
                        Select Case TipoFichero
                            Case "TFCOAS.DOCVIS"
                                fr.FicheroOrigen = "PAGADOS/" & FcsRef.FicherosColegio.NombreFichero & ".fvce"
                                fr.FicheroDestino = cap.RutaDatos & "DOCUMENTOS_SOLDEREL\" & FcsRef.FicherosColegio.NombreFichero & ".fvce"
                            Case "TFCOAS.FRA"
                                fr.FicheroOrigen = "FACTURAS/" & FcsRef.FicherosColegio.NombreFichero & ".fraf"
                                fr.FicheroDestino = cap.RutaDatos & "FACTURAS\" & FcsRef.FicherosColegio.NombreFichero & ".fraf"
                            Case "TFCOAS.NV"
                                fr.FicheroOrigen = "NOTASVISADO/" & FcsRef.FicherosColegio.NombreFichero & ".nvf"
                                fr.FicheroDestino = cap.RutaDatos & "NOTAS_VISADO\" & FcsRef.FicherosColegio.NombreFichero & ".nvf"
                            Case "TFCOAS.AC"
                                fr.FicheroOrigen = "AVISOSCOBRO\" & FcsRef.FicherosColegio.NombreFichero & ".pdf"
                                fr.FicheroDestino = cap.RutaDatos & "AVISOS_COBRO\" & FcsRef.FicherosColegio.NombreFichero & ".pdf"
                            Case Else 'Cualquier otra cosa es un error
                                Throw New Exception("Tipo de fichero no soportado")

                        End Select

                        FicherosARecibir.Add(fr)
                    End If

                    ' The state comes from the database on every refresh. An entry that is
                    ' RECIBIENDO or in error is therefore set back to PREPARANDO_LA_DESCARGA or
                    ' PENDIENTE_RECEPCION when the refresh runs.
                    If Not FcsRef.FechaPuestoADisposicion.HasValue Then
                        fr.Estado = EstadoRecepcion.PREPARANDO_LA_DESCARGA
                    Else
                        If Not FcsRef.FechaDescarga.HasValue Then
                            fr.Estado = EstadoRecepcion.PENDIENTE_RECEPCION
                        Else

                            fr.Estado = EstadoRecepcion.RECIBIDO
                        End If
                    End If

                Next

                ' The member's own original files are handled the same way, using a separate
                ' request table and a separate id.
                Dim FCFS = (From x In Db.FicherosColegiadosSolicitados Where x.idColegiado = idColegiado AndAlso x.FechaDescarga.HasValue = False AndAlso x.FechaCancelacion.HasValue = False AndAlso x.idFicheroColegiado.HasValue).ToList()
                For Each FcfRef In FCFS
                    Dim fr = FicherosARecibir.FirstOrDefault(Function(x) x.idFichero = FcfRef.idFicheroColegiado AndAlso x.EsFicheroDeColegiado = True AndAlso x.idFicheroSolicitado = FcfRef.idFicheroColegiadoSolicitado)
                    If fr Is Nothing Then

                        ' The name is the NRL plus the file number padded to three digits.
                        ' Example: NRL "N" and number 7 give "N_007.fir".
                        fr = New FicheroRecepcion With {.idFichero = FcfRef.idFicheroColegiado, .idFicheroSolicitado = FcfRef.idFicheroColegiadoSolicitado, .NombreFichero = FcfRef.FicherosColegiados.Documentos.NRL & "_" & FcfRef.FicherosColegiados.NumeroFichero.ToString.PadLeft(3, "0"c) & ".fir", .TipoDocumento = If(FcfRef.FicherosColegiados.Documentos.TiposDocumentos IsNot Nothing, FcfRef.FicherosColegiados.Documentos.TiposDocumentos.Descripcion, "DESCONOCIDO")}
                        fr.TipoFichero = "DOCUMENTO ORIGINAL DE COLEGIADO/S"
                        fr.Progreso = 0
                        fr.Direccion = FcfRef.FicherosColegiados.Documentos.Trabajos.Domicilio
                        fr.Municipio = If(FcfRef.FicherosColegiados.Documentos.Trabajos.Municipios IsNot Nothing, FcfRef.FicherosColegiados.Documentos.Trabajos.Municipios.Nombre & " (" & FcfRef.FicherosColegiados.Documentos.Trabajos.Municipios.Provincias.Nombre & ")", "")
                        fr.ClaseTrabajo = FcfRef.FicherosColegiados.Documentos.Trabajos.ClaseTrabajo
                        fr.DescripcionTrabajo = FcfRef.FicherosColegiados.Documentos.Trabajos.DescripcionTrabajo
                        fr.NRL = FcfRef.FicherosColegiados.Documentos.NRL

                        fr.FicheroOrigen = "ORIGINALES/" & fr.NombreFichero
                        fr.FicheroDestino = cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & fr.NombreFichero
                        fr.EsFicheroDeColegiado = True
                        FicherosARecibir.Add(fr)
                    End If

                    If Not FcfRef.FechaPuestoADisposicion.HasValue Then
                        fr.Estado = EstadoRecepcion.PREPARANDO_LA_DESCARGA
                    Else
                        If Not FcfRef.FechaDescarga.HasValue Then
                            fr.Estado = EstadoRecepcion.PENDIENTE_RECEPCION
                        Else
                            fr.Estado = EstadoRecepcion.RECIBIDO
                        End If
                    End If
                Next
            Catch ex As Exception
                ErrorNoControlado("ActualizaFicherosPendientesDeRecibir", ex)
            End Try
            ' Cleared outside the Try, so a failed refresh does not block later ones.
            ActualizandoFicherosPendientes = False
        End If
    End Sub

    ''' <summary>
    ''' Starts at 200 ms and is switched to 30 seconds after the first tick.
    ''' </summary>
    Private Shared WithEvents dt As Windows.Threading.DispatcherTimer

    Private Shared Sub dt_tick(sender As Object, e As EventArgs) Handles dt.Tick
        ' Paused entries are left out on timer ticks.
        RecibirFicherosPendientes(False)
        dt.Interval = TimeSpan.FromMilliseconds(30000)
    End Sub
    Private Shared RecibiendoFicherosPendientes As Boolean

    ''' <summary>
    ''' With IncluirPausados set, entries paused after repeated errors are retried too. Starting a
    ''' download clears their Pausado flag.
    ''' </summary>
    Friend Shared Sub RecibirFicherosPendientes(IncluirPausados As Boolean)
        'Recibimos los ficheros pendientes de recibir
        If Not RecibiendoFicherosPendientes Then
            RecibiendoFicherosPendientes = True
            Try

                Dim ActualizadoLaLista As Boolean = False
                ' Refreshes when there is no list, no refresh has happened yet, or the last one is
                ' over 60 seconds old. Example: a refresh 45 seconds ago is reused as it is.
                If FicherosARecibir Is Nothing OrElse FechaUltimaActualizacionFicherosPendientes Is Nothing OrElse Now.Subtract(FechaUltimaActualizacionFicherosPendientes.Value).TotalSeconds > 60 Then
                    If FicherosARecibir Is Nothing Then FicherosARecibir = New List(Of FicheroRecepcion)
                    ActualizaFicherosPendientesDeRecibir()
                    ActualizadoLaLista = True
                End If

                Dim FicherosParaRecibir As IEnumerable(Of FicheroRecepcion)

                ' FicherosParaRecibir is a deferred query, so each Count re-evaluates it. When
                ' nothing is receivable, the list is refreshed once more, and the loop ends after
                ' that refresh whatever it finds.
                Do
                    If IncluirPausados Then
                        FicherosParaRecibir = (FicherosARecibir.Where(Function(x) x.Estado = EstadoRecepcion.PENDIENTE_RECEPCION Or x.Estado = EstadoRecepcion.ERROR_EN_LA_RECEPCION))
                    Else
                        FicherosParaRecibir = (FicherosARecibir.Where(Function(x) x.Pausado = False And (x.Estado = EstadoRecepcion.PENDIENTE_RECEPCION Or x.Estado = EstadoRecepcion.ERROR_EN_LA_RECEPCION)))
                    End If
                    If FicherosParaRecibir.Count = 0 And ActualizadoLaLista = False Then
                        ActualizaFicherosPendientesDeRecibir()
                        ActualizadoLaLista = True
                    End If
                Loop Until ActualizadoLaLista Or FicherosParaRecibir.Count > 0

                ' RecibeFich is an Async Sub, so each call returns at its first Await and the
                ' downloads run at the same time. Its own Catch handles failures after that point,
                ' not this one.
                For Each Fr In FicherosParaRecibir

                    Try
                        Fr.Pausado = False
                        Fr.DescripcionError = ""
                        RecibeFich(Fr)

                    Catch ex As Exception
                        'seguimos ...
                        ErrorNoControlado("EnviarFicherosPendientes", ex)
                    End Try

                Next

                ' Downloads just started are still RECIBIENDO, so the timer keeps running. It
                ' stops only when every entry is RECIBIDO or the list is empty.
                If FicherosARecibir Is Nothing OrElse (Not FicherosARecibir.Any(Function(x) Not x.Estado = EstadoRecepcion.RECIBIDO)) Then
                    dt.Stop()
                End If
            Catch ex As Exception
                ErrorNoControlado("EnviarFicherosPendientes", ex)
            End Try

            ' Cleared outside the Try, so an error in one pass does not block later ticks.
            RecibiendoFicherosPendientes = False
        End If
    End Sub
    Public Shared Async Sub RecibeFich(fich As FicheroRecepcion)
        Dim res As FtpStatus
        Dim Descarga As Task(Of FluentFTP.FtpStatus) = Nothing
        Dim Cliente As AsyncFtpClient = Nothing

        Try

            ' A new token source for each attempt is stored on the entry, so whoever holds the
            ' entry can cancel this download.
            fich.Cancelar = New CancellationTokenSource
            fich.Progreso = 0
            fich.Estado = EstadoRecepcion.RECIBIENDO
            fich.DescripcionError = ""
            Cliente = ConfiguraAsyncFluentFTP()
            Await Cliente.Connect(fich.Cancelar.Token)

            ' FtpProgress gives a percentage, which is stored as a whole number; 100 is used below
            ' as a fallback sign of success.
            Dim Progreso = New Progress(Of FtpProgress)(Sub(p) fich.Progreso = CInt(p.Progress))
            ' After a restart, an existing ".tmp" file is overwritten and the error count is
            ' reset. Otherwise the download resumes from the partial ".tmp" file.
            If fich.Reiniciar Then
                fich.NumerosErrores = 0
                fich.Reiniciar = False
                Descarga = Cliente.DownloadFile(fich.FicheroDestino & ".tmp", fich.FicheroOrigen, FtpLocalExists.Overwrite, FtpVerify.None, Progreso, fich.Cancelar.Token)
            Else
                Descarga = Cliente.DownloadFile(fich.FicheroDestino & ".tmp", fich.FicheroOrigen, FtpLocalExists.Resume, FtpVerify.None, Progreso, fich.Cancelar.Token)
            End If
            Await Descarga

            res = Descarga.Result
            ' Success or Skipped counts as received. Other results count as received only when
            ' progress reached 100, and as an error otherwise.
            If res = FtpStatus.Success Or res = FtpStatus.Skipped Then
                fich.Estado = EstadoRecepcion.RECIBIDO
            Else
                If Descarga.IsCanceled Then

                Else
                    If fich.Progreso = 100 Then
                        fich.Estado = EstadoRecepcion.RECIBIDO
                    Else
                        fich.Estado = EstadoRecepcion.ERROR_EN_LA_RECEPCION
                    End If
                End If
            End If
            If fich.Estado = EstadoRecepcion.RECIBIDO Then
                Dim hash As String
                Try
                    ' Hashes the temporary file and compares the result with the hash the service
                    ' reports for the remote path, given with backslashes. A mismatch marks the
                    ' entry for a full restart, so the bad bytes are not resumed.
                    hash = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(fich.FicheroDestino & ".tmp")

                    Dim wcfc = ObtieneWCFSolderelExterno()
                    Dim Autenticador = EnlacePKI.ObtieneAutenticador(wcfc, 6)
                    If hash <> wcfc.SHA256Fichero(Autenticador, NIFColegiado, fich.FicheroOrigen.Replace("/", "\").Substring(0)) Then
                        fich.Estado = EstadoRecepcion.ERROR_EN_LA_RECEPCION
                        fich.Reiniciar = True
                        fich.DescripcionError = "No Coincide el Hash"
                    End If

                Catch ex As Exception
                    fich.Estado = EstadoRecepcion.ERROR_EN_LA_RECEPCION
                    fich.DescripcionError = ex.Message
                End Try
                ' Only a verified file replaces the destination. FechaDescarga is then stamped so
                ' later refreshes no longer load this request.
                If fich.Estado = EstadoRecepcion.RECIBIDO Then
                    If File.Exists(fich.FicheroDestino) Then File.Delete(fich.FicheroDestino)
                    File.Move(fich.FicheroDestino & ".tmp", fich.FicheroDestino)

                    Dim db As COASVDEntities = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)

                    If fich.EsFicheroDeColegiado Then
                        Dim reg = (From x In db.FicherosColegiadosSolicitados Where x.idFicheroColegiadoSolicitado = fich.idFicheroSolicitado).First
                        reg.FechaDescarga = Now

                        fich.Estado = EstadoRecepcion.RECIBIDO
                    Else
                        Dim reg = (From x In db.FicherosColegioSolicitados Where x.idFicheroSolicitado = fich.idFicheroSolicitado).First
                        reg.FechaDescarga = Now
                        fich.Estado = EstadoRecepcion.RECIBIDO
                    End If
                    db.SaveChanges()
                End If
            End If

            ' Ten errors since the last restart pause the entry and mark it to restart from
            ' scratch. Example: the tenth failure pauses it, and it is then retried only when
            ' IncluirPausados is set.
            If fich.Estado = EstadoRecepcion.ERROR_EN_LA_RECEPCION Then
                fich.NumerosErrores += 1
                If fich.NumerosErrores >= 10 Then
                    fich.Reiniciar = True
                    fich.Pausado = True
                End If
            End If

            Await Cliente.Disconnect()

        Catch ex As Exception
            ' Disconnect is not awaited, and any failure from it is ignored.
            Try
                Cliente.Disconnect()
            Catch ex2 As Exception

            End Try

            ' A cancelled download is not counted as an error; any other failure is counted the
            ' same way as above.
            If Descarga Is Nothing OrElse Not Descarga.IsCanceled Then
                fich.Estado = EstadoRecepcion.ERROR_EN_LA_RECEPCION
                fich.DescripcionError = ex.Message
                fich.NumerosErrores += 1
                If fich.NumerosErrores >= 10 Then
                    fich.Reiniciar = True
                    fich.Pausado = True
                End If
            End If

        End Try

    End Sub

End Class
