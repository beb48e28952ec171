' Builds and edits one document of a job: it loads or creates a Documentos entity, binds it to the
' grids and fields, lets the user attach PDF files per section, sign, remove signatures and send
' the document, and polls the database while a send is in progress. EstableceDCPrincipal chooses
' the record. A new record is a copy of the newest matching document of the job, or a blank one.
' An existing record is loaded by id. Either way it then sets every data context. Shared state
' lives in bd (the context opened by ObtieneBD, which must run before EstableceDCPrincipal) and ra
' (the current document). Toolbar state follows ra.idEstado through HabilitaDeshabilitaBotones,
' and a one-second DispatcherTimer reloads the control when a separate connection reports a
' different state.
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports bdCOASVD.Utilidades
Imports PelroNix.Comun
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports PKICOAS
Imports tsl5
Imports tsl5.Extensiones
Imports tsWPF
Imports tsWPF.Comun
Imports tsWPF.tsUserControl

Public Class ucDocumentoCFO
    Inherits tsUserControl

    ''' <summary>
    ''' Entity context opened by ObtieneBD; all queries and saves here go through it except the poll
    ''' in dt_tick, which opens its own connection.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Document being edited, replaced on each EstableceDCPrincipal call; grids and fields bind to
    ''' it or to its related collections, and most handlers read it.
    ''' </summary>
    Dim ra As bdCOASVD.Documentos
    ''' <summary>
    ''' Id of the document to open; Nothing makes EstableceDCPrincipal build a new document, and
    ''' DespuesGuardar fills it with the saved id.
    ''' </summary>
    Friend _idDocumento As Integer?
    ''' <summary>
    ''' Type applied to a new document, both when it is copied and when it is blank.
    ''' </summary>
    Private _idTipoDocumento As Integer?
    ''' <summary>
    ''' Send button created here and added to the toolbar in ContenedorAplicacionEstablecido; its
    ''' click runs btEnviar_ItemClick.
    ''' </summary>
    Private btEnviar As New BarButtonItem
    ''' <summary>
    ''' Polling timer, created once by IniciarTemporizador and stopped by dt_tick when the document
    ''' leaves the sending states.
    ''' </summary>
    Protected Friend dt As DispatcherTimer
    ''' <summary>
    ''' Dispatcher captured by IniciarTemporizador; dt_tick runs the reload through it.
    ''' </summary>
    Friend disp As Dispatcher
    ''' <summary>
    ''' Lock that keeps the bodies of two ticks from overlapping.
    ''' </summary>
    Private Bloqueo As New Object
    ''' <summary>
    ''' Job the document belongs to; it filters the documents that can be copied and is assigned to
    ''' a blank document.
    ''' </summary>
    Friend idTr As Integer

#Region "Propiedades Heredadas"
    ''' <summary>
    ''' Only stores the ids; no data is loaded until EstableceDCPrincipal runs.
    ''' </summary>
    Public Sub New(idTrabajo As Integer, Optional idTipoDocumento As Integer? = Nothing, Optional idDocumento As Integer? = Nothing)

        MyBase.New()
        InitializeComponent()
        _idTipoDocumento = idTipoDocumento
        _idDocumento = idDocumento
        idTr = idTrabajo

    End Sub

    ''' <summary>
    ''' Key of the open record, e.g. "DocumentoCFO.125" for document 125; in any state but Nuevo it
    ''' reads ra, so ra must already be loaded.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Nuevo Then
                Return "DocumentoCFO.Nuevo"
            Else
                Return "DocumentoCFO." & ra.idDocumento.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Documento"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Documentos"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    ''' <summary>
    ''' Caption of the dock panel, e.g. "Documento 125" for an existing document with id 125.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = EstadosAplicacion.Nuevo Then
            docpanel.Caption = "Documento. Nuevo"
        Else
            docpanel.Caption = "Documento " & ra.idDocumento.ToString
        End If

    End Sub

    Public Overrides Sub Cargado()
    End Sub

    ''' <summary>
    ''' Returns Nuevo when FuerzaNuevo is set or no id was given, otherwise Modificado with the
    ''' stored document loaded. Background and Refrescar are not read. Both paths end in the same
    ''' binding block, so each must leave ra and ra.Trabajos set.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion

        If FuerzaNuevo OrElse Not _idDocumento.HasValue Then
            ra = New bdCOASVD.Documentos
            EstableceDCPrincipal = EstadosAplicacion.Nuevo

            ' For a blank document both references start as empty strings, so the check in
            ' EstadoCambiado leaves the pre-payment fields editable.
            ra.ReferenciaPagoAnticipadoAsignada = ""
            ra.ReferenciaPagoAnticipado = ""
            ra.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)


            ' Candidate templates: documents of this job whose type code, lower-cased, is one of
            ' the two listed codes, newest id first so First gives the latest.
            Dim rs = (From d In bd.Documentos Where d.NRL <> Nothing And d.idTrabajo = idTr And (d.idTipoDocumento IsNot Nothing AndAlso (d.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or d.TiposDocumentos.Codigo.ToLower = "solicitud de registro")) Order By d.idDocumento Descending).ToList
            ' First throws if idTr names no stored job.
            Dim trabajo = (From t In bd.Trabajos).First(Function(x) x.idTrabajo = idTr)

            If rs.Count > 0 Then
                ' The related collections are loaded before the entity is re-marked, so the loops
                ' below can mark every loaded row as well.
                rs.First.ArqInter.Load()
                rs.First.Colaboradores.Load()
                rs.First.Propiedades.Load()
                ra = rs.First
                ' The newest matching document becomes the template. Its other fields are kept,
                ' while everything tied to one submission (state, NRL, files, amounts, visa dates,
                ' verification code) is cleared below.
                ra.idTipoDocumento = _idTipoDocumento
                If _idTipoDocumento.HasValue Then
                    ra.TiposDocumentos = (From x In bd.TiposDocumentos).First(Function(x) x.idTipoDocumento = _idTipoDocumento.Value)
                End If
                ra.DescripcionTipoDocumento = Nothing
                ra.FechaVisado = Nothing
                ra.FechaVisadoPapel = Nothing
                ra.Documento = Nothing
                ra.DocumentoExterno = Nothing
                ra.DocumentoExternoAdjunto = ""
                ra.DocumentoGeneradoExternamente = False
                ra.DocumentoGeneradoExternamenteAdjunto = False
                ra.Estructura = Nothing
                ra.FicheroEscaneado = Nothing
                ra.idEstado = Nothing
                ra.ImporteGastos = 0
                ra.ImportePagoAnticipado = 0
                ra.NRL = Nothing
                ra.NumeroExpedienteDocumento = Nothing
                ra.UltimoEnvio = 0
                ra.VisadoUrgente = False
                ra.idTipoDocumentoSOLDEREL = Nothing
                ra.CodigoVerificacionSeguro = Nothing
                ' Marking the loaded entity Added makes the context insert it as a new row on save
                ' rather than update the template. Interveners, owners and collaborators get the
                ' same state, so they are inserted as copies too.
                bd.ObjectStateManager.ChangeObjectState(ra, EntityState.Added)


                For Each io As bdCOASVD.ArqInter In ra.ArqInter
                    bd.ObjectStateManager.ChangeObjectState(io, EntityState.Added)
                Next
                For Each ip In ra.Propiedades
                    bd.ObjectStateManager.ChangeObjectState(ip, EntityState.Added)
                Next
                For Each ic In ra.Colaboradores
                    bd.ObjectStateManager.ChangeObjectState(ic, EntityState.Added)
                Next
            Else
                ' No template found: the blank document is linked straight to the job.
                ra.idTrabajo = trabajo.idTrabajo
                ra.Trabajos = trabajo
            End If

            ' Applies to both paths. The type lookup uses First, so _idTipoDocumento must name a
            ' row of TiposDocumentos.
            ra.NRL = Nothing
            ra.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
            ra.TiposDocumentos = (From x In bd.TiposDocumentos).First(Function(x) x.idTipoDocumento = _idTipoDocumento)
            ra.idTipoDocumento = _idTipoDocumento

            ' Si hay ficheros, carga el desglose, sino lo crea tmb.
            ' Tengo que crear el fichero de documento
            Dim ListaFichDoc As New List(Of bdCOASVD.FicheroDocumento)

            ' Builds the section list from the type's base structure in Apartado order. Each entry
            ' copies section, mandatory flag, description, structure id and owners-signature flag,
            ' and NombreFichero stays empty until a PDF is picked. The list replaces whatever ra
            ' held.
            For Each ed In ra.TiposDocumentos.EstructuraDocumentoBase.OrderBy(Function(x) x.Apartado)
                Dim x As New bdCOASVD.FicheroDocumento
                With x
                    .Apartado = ed.Apartado
                    .Obligatorio = ed.Obligatorio
                    .Descripcion = ed.Descripcion
                    .idEstructura = ed.idEstructura
                    .RequiereFirmaPropiedades = ed.RequiereFirmaPropiedades
                End With
                ListaFichDoc.Add(x)
            Next
            ra.FicherosDelDocumento = ListaFichDoc
        Else
            ' Existing document: First throws if the id is not found.
            ra = (From x In bd.Documentos).First(Function(x) x.idDocumento = _idDocumento.Value)
            EstableceDCPrincipal = EstadosAplicacion.Modificado

            Dim Tr = ra.Trabajos
            ' A state-4 document with no member files drops back to state 2, which
            ' HabilitaDeshabilitaBotones treats as editable (Save and file picker on).
            If Not ra.FicherosColegiados.Any AndAlso ra.idEstado = 4 Then ra.idEstado = 2

            ' A document with no interveners gets copies of the interveners, collaborators and
            ' owners of the newest other matching document. Each copy points at this document's id.
            If ra.ArqInter.Count = 0 Then
                ' Excludes this document and documents with no type, ordered newest id first so
                ' First takes the latest.
                Dim ListaDocumentos = ra.Trabajos.Documentos.Where(Function(d) d.idDocumento <> ra.idDocumento AndAlso d.idTipoDocumento IsNot Nothing AndAlso (d.NRL IsNot Nothing And d.NRL <> "" And d.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or d.TiposDocumentos.Codigo.ToLower = "solicitud de registro")).OrderByDescending(Function(x) x.idDocumento).ToList
                If ListaDocumentos.Count > 0 Then
                    Dim doc = ListaDocumentos.First
                    For Each io As bdCOASVD.ArqInter In doc.ArqInter
                        Dim nio As New bdCOASVD.ArqInter
                        nio.idColegiado = io.idColegiado
                        ' The copies take this document's id and join its collections, so the next
                        ' Guardar inserts them.
                        nio.idDocumento = ra.idDocumento
                        nio.idSdad = io.idSdad
                        nio.idTipoIntervencion = io.idTipoIntervencion
                        nio.PorcentajeCOOSS = io.PorcentajeCOOSS
                        nio.PorcentajeDIREEJEC = io.PorcentajeDIREEJEC
                        nio.PorcentajeDIREOBRA = io.PorcentajeDIREOBRA
                        nio.PorcentajeESSEBSS = io.PorcentajeESSEBSS
                        nio.PorcentajeFUNICA = io.PorcentajeFUNICA
                        nio.PorcentajeIntervencion = io.PorcentajeIntervencion
                        nio.PorcentajePBASICO = io.PorcentajePBASICO
                        nio.PorcentajePEJECUCION = io.PorcentajePEJECUCION
                        nio.PorcentajePROYECTO = io.PorcentajePROYECTO
                        nio.TipoIntervencionHP = io.TipoIntervencionHP
                        ra.ArqInter.Add(nio)

                    Next

                    For Each c In doc.Colaboradores
                        Dim nc As New bdCOASVD.Colaboradores
                        nc.DescripcionTrabajo = c.DescripcionTrabajo
                        nc.idDocumento = ra.idDocumento
                        nc.idEntidad = c.idEntidad
                        ra.Colaboradores.Add(nc)
                    Next

                    For Each c In doc.Propiedades
                        Dim np As New bdCOASVD.Propiedades
                        np.idEntidad = c.idEntidad
                        np.Participacion = c.Participacion
                        np.idDocumento = ra.idDocumento
                        ra.Propiedades.Add(np)
                    Next
                End If
            End If
        End If
        ' Status and identifiers bind to the document; the location and identification groups bind
        ' to its job.
        tbEstado.DataContext = ra
        lgLocalizacion.DataContext = ra.Trabajos
        lgDatosIdentificativos.DataContext = ra.Trabajos
        teNRL.DataContext = ra
        teNED.DataContext = ra
        teClaveDescarga.DataContext = ra
        gcFirmas.ItemsSource = ra.ArqInter
        gcficheroscolegiados.ItemsSource = ra.FicherosColegiados
        gcDesglose.ItemsSource = ra.FicherosDelDocumento
        ' With a member id, that member's NIF selects the college files through
        ' Comun.ObtieneFicherosDocumento, and First throws if the member is missing. With zero,
        ' the document's own college files are shown, minus those whose HASH is "NO DISPONIBLE".
        If idColegiado <> 0 Then
            Dim NifColegiado = (From x In bd.Colegiados Where x.idColegiado = idColegiado).First.NIF
            gcFicherosColegio.ItemsSource = Comun.ObtieneFicherosDocumento(ra, NifColegiado)
        Else
            gcFicherosColegio.ItemsSource = ra.FicherosColegio.Where(Function(X) X.HASH <> "NO DISPONIBLE").ToList
        End If

        ' Visado jobs hide the payment group; any other job code keeps it and relabels the
        ' expedient field as the SOLDEREL registry number.
        If ra.Trabajos.Enumeraciones.Codigo = "TIPTRA.VISADO" Then
            lgDatosPago.Visibility = Visibility.Collapsed
        Else
            liExpedienteDoc.Label = "Nº Registro SOLDEREL:"
        End If
        ' Set last so that ra is the source for any binding not given its own context above.
        DataContext = ra

    End Function

    ''' <summary>
    ''' Opens a new context on the first configured database and keeps it in bd for later use by
    ''' this control.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object

        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd

    End Function

    ''' <summary>
    ''' All actions except creating a record; the Nuevo link is also removed from the toolbar in
    ''' ContenedorAplicacionEstablecido.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As Permisos
        ObtienePermisos = New Permisos With {.Consultar = True, .Eliminar = True, .Modificar = True, .Otros = True, .Nuevos = False}
    End Function



#End Region
    Private Sub ucDocumentoCFO_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar

        ' Keeping the saved id sends the next reload down the existing-document path instead of
        ' building another new one.
        _idDocumento = ra.idDocumento
    End Sub

    Private Sub ucDocumentoCFO_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar
        ' Serializes the section list into Estructura just before saving, so attached file names
        ' and added sections are stored with the document.
        ra.Estructura = tsl5.Utilidades.Serializar(ra.FicherosDelDocumento)
    End Sub


    Private Sub EliminaFirmas_ItemClick(sender As Object, e As ItemClickEventArgs)
        ' The latest file is the one with the highest NumeroFichero; Last throws when there are no
        ' sent files.
        Dim fic = ra.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last
        ' Resets the latest file: state 47, no signature block, empty base hashes and every signer
        ' unsigned. The document returns to state 2, which HabilitaDeshabilitaBotones treats as
        ' editable again.
        fic.idEstado = 47
        fic.BloqueFirma = Nothing
        fic.HashFichBase1 = ""
        fic.HashFichBase2 = ""
        ' Path is data folder, NRL, underscore, file number padded to three digits and ".fir";
        ' e.g. NRL "ABC" and file 7 give DOCUMENTOS_COLEGIADOS\ABC_007.fir. It is deleted only if
        ' it exists.
        Dim RutaFichero = cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & fic.Documentos.NRL & "_" & fic.NumeroFichero.ToString.PadLeft(3, "0"c) & ".fir"
        If System.IO.File.Exists(RutaFichero) Then
            System.IO.File.Delete(RutaFichero)
        End If
        ra.idEstado = 2
        For Each f In fic.Firmantes
            f.HaFirmado = False
        Next
        ' The reset is saved first; then any pending send entry for that file is dropped from
        ' Envios.FicherosEnvios and the control reloads.
        Guardar(Nothing, Nothing, False, True, 0)
        If Envios.FicherosEnvios IsNot Nothing Then
            Dim ficEnvio = Envios.FicherosEnvios.Where(Function(f) f.idFichero = fic.idFicheroColegiado)
            If ficEnvio.Count > 0 Then Envios.FicherosEnvios.Remove(ficEnvio.First)
        End If
        RefrescaUC(True, False)
    End Sub

    Private Sub btEnviar_ItemClick(sender As Object, e As ItemClickEventArgs)
        Try
            ' A False result from Guardar counts as saved; the other branch logs "not sent because
            ' not saved". Only then is the document checked and sent.
            If Not Guardar(Nothing, Nothing, False, True, 0) Then
                Envios.CompruebaListoEnvio(bd, ra)
                ' The newest file by generation date is marked ComunicadoColegio and saved before
                ' the send starts.
                Dim fc = ra.FicherosColegiados.OrderBy(Function(x) x.FechaGeneracion).Last
                fc.idEstado = bdCOASVD.Estados.EstadosFicheros.ComunicadoColegio
                Guardar(Nothing, Nothing, False, True, 0)

                ' Delete, unlock and send are disabled while sending. First throws if the toolbar
                ' lacks these items; ContenedorAplicacionEstablecido adds btDesbloqueaDoc and
                ' btEnviar.
                Dim b = Me.ContenedorAplicacion.BarraBotones.Items.Where(Function(mi As BarItem) mi.Name = "btEliminar").First
                Dim b2 = Me.ContenedorAplicacion.BarraBotones.Items.Where(Function(mi As BarItem) mi.Name = "btDesbloqueaDoc").First
                b.IsEnabled = False
                b2.IsEnabled = False
                btEnviar.IsEnabled = False
                ' The window holding this control must be a dxwInicio for this conversion to
                ' succeed.
                Dim ven As dxwInicio = Window.GetWindow(Me)
                Envios.Enviar(ven)

                ' Vuelvo a lanzar el timer por si hubiera habido problemas con el guardado que estuviera guardando antes
                IniciarTemporizador()
            Else
                Anadelogtxt("EnviarClick. No enviado al no guardar", cap.RutaDatos & "Enviar.log")
            End If


        Catch ex As TSException

            ' TSExceptions matched exactly as ERROR_COMUN are only shown to the user; any other
            ' exception is also passed to ErrorNoControladoAp, and non-TS ones show the stack
            ' trace too.
            If Not TSException.Es(ex, "ERROR_COMUN", TSException.ModoBusquedaEnum.Exacto) Then
                ErrorNoControladoAp(Me, ex)
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message & vbCrLf & ex.StackTrace, "Error")
        End Try

    End Sub

    Private Sub dt_tick(sender As Object, e As EventArgs) '
        ' Each tick reads the state through a fresh connection. The entity held in bd keeps its
        ' cached values, so it would never show a change. A difference reloads the control on the
        ' UI dispatcher, and any state but 5 and 6 (sending) stops the polling.
        SyncLock Bloqueo
            Using bdt = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
                ' First throws if the document no longer exists in the database.
                Dim r1 = (From d In bdt.Documentos Where d.idDocumento = ra.idDocumento).First
                If r1.idEstado <> ra.idEstado Then
                    ' Dispatcher.Invoke is synchronous, so the reload finishes while the lock is
                    ' still held.
                    disp.Invoke(New Action(AddressOf RecargaDocumento), DispatcherPriority.Send)
                End If
                If r1.idEstado = bdCOASVD.Estados.EstadosDocumento.DocumentoEnEnvio OrElse r1.idEstado = bdCOASVD.Estados.EstadosDocumento.ComunicadoColegio Then
                    'ejecutando envío
                Else
                    dt.Stop()
                End If
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Captures the current dispatcher for dt_tick, creates the timer once with a one-second
    ''' interval and starts it only when stopped. Repeated calls therefore never add a second Tick
    ''' handler or restart a running timer.
    ''' </summary>
    Public Sub IniciarTemporizador()
        disp = Dispatcher.CurrentDispatcher
        If dt Is Nothing Then
            dt = New DispatcherTimer
            dt.Interval = TimeSpan.FromMilliseconds(1000)
            AddHandler dt.Tick, AddressOf dt_tick
        End If
        If Not dt.IsEnabled Then dt.Start()
    End Sub

    ''' <summary>
    ''' Parameterless wrapper so the reload fits the Action delegate used in dt_tick.
    ''' </summary>
    Private Sub RecargaDocumento()
        RefrescaUC(True, False)
    End Sub

    Private Sub ucDocumentoCFO_EstadoCambiado(EstadoAnterior As EstadosAplicacion, EstadoNuevo As EstadosAplicacion) Handles Me.EstadoCambiado
        Try

            Select Case EstadoNuevo
                Case EstadosAplicacion.Nuevo
                    ' A new document starts in state 2 with the server time as creation date.
                    ra.idEstado = 2
                    ra.FechaCreacion = AhoraSqlServer(bd)
                    HabilitaDeshabilitaBotones(ra)
                Case EstadosAplicacion.Modificado

                    ' The pre-payment fields lock once a non-empty reference equals the assigned
                    ' one; e.g. "R1"/"R1" locks them, while "R1"/"" or ""/"" leaves them editable.
                    If ra.ReferenciaPagoAnticipado <> "" And ra.ReferenciaPagoAnticipado = ra.ReferenciaPagoAnticipadoAsignada Then
                        teReferenciaPagoAnticipado.IsReadOnly = True
                        teImportePagoAnticipado.IsReadOnly = True
                    Else
                        teReferenciaPagoAnticipado.IsReadOnly = False
                        teImportePagoAnticipado.IsReadOnly = False
                    End If
                    HabilitaDeshabilitaBotones(ra)
                    ' Polling restarts when a pending send list exists, or when there is none and
                    ' the newest file by generation date is in ComunicadoColegio. A document with
                    ' no member files does not start it here.
                    Dim fics = ra.FicherosColegiados.OrderBy(Function(x) x.FechaGeneracion)
                    If fics.Count > 0 Then
                        If Envios.FicherosEnvios IsNot Nothing Then
                            Dim ficEnvio = Envios.FicherosEnvios.Where(Function(f) f.idFichero = fics.Last.idFicheroColegiado)

                            ' Reiniciamos el timer
                            IniciarTemporizador()
                        Else
                            ' .Value throws if that file has no state.
                            If fics.Last.idEstado.Value = bdCOASVD.Estados.EstadosFicheros.ComunicadoColegio Then
                                ' Reiniciamos el timer
                                IniciarTemporizador()
                            End If
                        End If

                    End If
            End Select

        Catch ex As Exception

            DXMessageBox.Show(ex.Message, "Error en EstadoCambiado")

        End Try

    End Sub
    ''' <summary>
    ''' FuerzaDeshabilitar turns everything off. For a modified document, states 2, 10 and 11 allow
    ''' saving and attaching files. States 3, 4 and 6 allow only unlocking and sending. Any other
    ''' state disables everything and calls EstableceSoloLectura. A new document can be saved but
    ''' not sent.
    ''' </summary>
    Private Sub HabilitaDeshabilitaBotones(ra As bdCOASVD.Documentos, Optional FuerzaDeshabilitar As Boolean = False)
        Try
            Dim GuardarItem = ContenedorAplicacion.BarraBotones.Items.Where(Function(mi As BarItem) mi.Name = "btGuardar").First '
            Dim EliminarItem = ContenedorAplicacion.BarraBotones.Items.Where(Function(mi As BarItem) mi.Name = "btEliminar").First '
            Dim DesbloqueaDoc = ContenedorAplicacion.BarraBotones.Items.Where(Function(mi As BarItem) mi.Name = "btDesbloqueaDoc").First '

            If FuerzaDeshabilitar Then
                GuardarItem.IsEnabled = False
                DesbloqueaDoc.IsEnabled = False
                EliminarItem.IsEnabled = False
                btEnviar.IsEnabled = False

                EstableceSoloLectura(False)
            Else
                Select Case Estado
                    Case EstadosAplicacion.Modificado
                        Select Case ra.idEstado
                            Case 2, 10, 11 'No requiere aprobacion previa
                                GuardarItem.IsEnabled = True
                                DesbloqueaDoc.IsEnabled = False
                                btEnviar.IsEnabled = False
                                btFichero.IsEnabled = True
                                btFichero.AllowDefaultButton = True

                            Case 3, 4, 6 'Toca desatascar
                                GuardarItem.IsEnabled = False
                                DesbloqueaDoc.IsEnabled = True
                                btEnviar.IsEnabled = True
                                btFichero.IsEnabled = False
                                btFichero.AllowDefaultButton = False

                            Case Else
                                GuardarItem.IsEnabled = False
                                DesbloqueaDoc.IsEnabled = False
                                EliminarItem.IsEnabled = False
                                btEnviar.IsEnabled = False
                                btFichero.IsEnabled = False
                                btFichero.AllowDefaultButton = False
                                EstableceSoloLectura(False)
                        End Select
                    Case EstadosAplicacion.Nuevo
                        GuardarItem.IsEnabled = True
                        DesbloqueaDoc.IsEnabled = False
                        btEnviar.IsEnabled = False
                End Select
            End If
            ' Runs after every branch: any file in the Enviado state keeps Delete disabled.
            If EliminarItem.IsEnabled AndAlso ra.FicherosColegiados.Where(Function(x) x.idEstado = bdCOASVD.Estados.EstadosFicheros.Enviado).Count > 0 Then EliminarItem.IsEnabled = False
        Catch ex As Exception
            ' Rethrown with the original as inner exception and the same message.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the unbound "hafirmado" column. The value is True only when the newest file by
    ''' NumeroFichero lists this row's member as a signer who has signed. States 10 and 11, no
    ''' loaded document or no files give False.
    ''' </summary>
    Private Sub gcFirmas_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs)
        If e.IsGetData Then
            Select Case e.Column.FieldName.ToLower
                Case "hafirmado"
                    If ra IsNot Nothing Then
                        If Not (ra.idEstado = 10 OrElse ra.idEstado = 11) Then
                            'filtro si hay un fichero colegiado
                            Dim fi = ra.FicherosColegiados.OrderBy(Function(f) f.NumeroFichero)
                            If fi.Count > 0 Then
                                ' The row's idColegiado is cast straight to Integer, so the source
                                ' row must hold a value.
                                Dim lisF As IEnumerable(Of bdCOASVD.Firmantes) = fi.Last.Firmantes.Where(Function(f) f.idColegiado = DirectCast(e.GetListSourceFieldValue("idColegiado"), Integer))
                                If lisF.Count > 0 Then
                                    e.Value = lisF.First.HaFirmado
                                Else
                                    e.Value = False
                                End If
                            Else
                                e.Value = False
                            End If
                        Else
                            e.Value = False
                        End If
                    Else
                        e.Value = False
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Handles a clicked link cell by column name. Member-file links open the document itself
    ''' (False) or its attachments (True). College-file links branch on the file type code, and
    ''' "guardarunacopia" sets SoloGuardarCopia to True. Codes not listed do nothing.
    ''' </summary>
    Private Async Sub ucDocumentoCFO_Enlazar(ByVal Celda As EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        Select Case Celda.Column.FieldName.ToLower
            Case "verdocumento"
                Dim fc = CType(Celda.RowData.Row, bdCOASVD.FicherosColegiados)
                AbreFicheroColegiado(fc, False)
            Case "verdocumentacionadjunta"
                Dim fc = CType(Celda.RowData.Row, bdCOASVD.FicherosColegiados)
                AbreFicheroColegiado(fc, True)
            Case "veracusederecibo"
                Dim fc = CType(Celda.RowData.Row, bdCOASVD.FicherosColegiados)
                AbreAcuseRecibo(fc)
            Case "veracusevisadorecibido"
                Dim fc = CType(Celda.RowData.Row, bdCOASVD.FicherosColegio)
                AbreAcuseVisadoRecibido(fc)
            Case "nombrefichero", "guardarunacopia"
                Dim FichColegio = CType(Celda.RowData.Row, bdCOASVD.FicherosColegio)
                Dim SoloGuardarCopia = Celda.Column.FieldName.ToLower = "guardarunacopia"
                Select Case FichColegio.Enumeraciones.Codigo
                    Case "TFCOAS.DOCVIS"
                        AbreFicheroColegio(FichColegio.idFicheroColegio, SoloGuardarCopia)
                    Case "TFCOAS.FRA"
                        AbreFactura(bd, FichColegio.idFicheroColegio, SoloGuardarCopia)
                    Case "TFCOAS.NV"
                        AbreNotaVisado(bd, FichColegio.idFicheroColegio, SoloGuardarCopia)
                    Case "TFCOAS.AC"
                        AbreAvisoCobro(bd, FichColegio.idFicheroColegio, SoloGuardarCopia)
                End Select
        End Select

    End Sub

    ''' <summary>
    ''' Opens the section's attached file with its default program; an empty name or a missing file
    ''' does nothing.
    ''' </summary>
    Private Sub VerDocumento(sender As Object, e As RoutedEventArgs)
        Dim fd As bdCOASVD.FicheroDocumento = CType(gcDesglose.CurrentItem, bdCOASVD.FicheroDocumento)
        If fd.NombreFichero.NothingAVacio = "" Then
            'se decide no hacer nada
        Else
            If System.IO.File.Exists(fd.NombreFichero) Then
                System.Diagnostics.Process.Start(fd.NombreFichero)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the current section's attachment only while Save is enabled; CommitEditing and
    ''' RefreshRow make the grid show the empty name.
    ''' </summary>
    Private Sub CancelarDocumento(sender As Object, e As RoutedEventArgs)
        If ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim fd As bdCOASVD.FicheroDocumento = CType(gcDesglose.CurrentItem, bdCOASVD.FicheroDocumento)
            If fd.NombreFichero.NothingAVacio = "" Then
                'se decide no hacer nada
            Else
                fd.NombreFichero = ""
                tvDesglose.CommitEditing()
                gcDesglose.RefreshRow(tvDesglose.FocusedRowHandle)
            End If
        Else
            DXMessageBox.Show("No se puede modificar la Solicitud.", "Error")

        End If
    End Sub

    ''' <summary>
    ''' Reentrancy flag for Firmar_Click; the Finally clears it after errors and early exits as
    ''' well.
    ''' </summary>
    Dim Firmando As Boolean
    ''' <summary>
    ''' Order: reject documents started on paper (no NRL but an expedient number), save, require a
    ''' file in every mandatory section, create the record of the file to sign, check identifiers,
    ''' sign the ZIP with the NIF of the focused intervener row, then save again. Errors are shown
    ''' and end the run.
    ''' </summary>
    Private Sub Firmar_Click(sender As Object, e As RoutedEventArgs)
        If Firmando Then
            ' Ya se está ejecutando el proceso de firma, no se ejecuta de nuevo
        Else
            Firmando = True
            Try
                Try

                    If ra.NRL.NothingAVacio = "" AndAlso ra.NumeroExpedienteDocumento.NothingAVacio <> "" Then
                        Throw New Exception("No se pueden firmar documentos que se iniciaron en papel.")
                    End If
                    ' A True result from Guardar ends signing, matching btEnviar_ItemClick, where
                    ' only False leads on.
                    If Guardar(Nothing, Nothing, True, True, 0) Then Exit Sub
                    If ra.FicherosDelDocumento.Any(Function(x) x.ObligatorioBoolean AndAlso x.NombreFichero.NothingAVacio = "") Then
                        Throw New Exception("Existen documentos obligatorios que no ha adjuntado.")
                    End If

                    EnlacePKI.GenerarRegistroFicheroAFirmar(ra, bd)

                    ' The focused row of the signatures grid picks the signer; with no focused row
                    ' the cast yields Nothing and reading its NIF throws, which the Catch shows.
                    EnlacePKI.CompruebaNTLyNRL(bd, ra, CType(gcFirmas.GetFocusedRow, bdCOASVD.ArqInter).Colegiados.NIF)

                    EnlacePKI.FirmarZIP(bd, Me, ra, CType(gcFirmas.GetFocusedRow, bdCOASVD.ArqInter).Colegiados.NIF)

                    Guardar(Nothing, Nothing, True, True, 0)

                Catch ex As Exception
                    DXMessageBox.Show(ex.Message, "Error")

                End Try

            Finally
                Firmando = False
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Removes the Nuevo link, then adds the unlock and send buttons and wires their clicks.
    ''' HabilitaDeshabilitaBotones and btEnviar_ItemClick look these buttons up by name, so the
    ''' names must stay as set here.
    ''' </summary>
    Private Sub ucDocumentoCFO_ContenedorAplicacionEstablecido() Handles Me.ContenedorAplicacionEstablecido
        Dim itNuevo = ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Where(Function(it As BarItemLinkBase) it.Name = "ilNuevo").First
        ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Remove(itNuevo)

        'Anade el boton de EliminaFirmas
        Dim btEliminaFirmas As New BarButtonItem
        btEliminaFirmas.Name = "btDesbloqueaDoc"
        Dim stream As New MemoryStream
        My.Resources.remove_signature_icon.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
        btEliminaFirmas.Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Resources/remove-signature-icon.png"))
        btEliminaFirmas.Hint = "Elimina Firmas (Desbloquea documento ya firmado (elimina firmas)"
        ContenedorAplicacion.BarraBotones.Items.Add(btEliminaFirmas)

        Dim EliminaFirmas As New BarButtonItemLink
        EliminaFirmas.Name = "ilDesbloqueaDoc"
        EliminaFirmas.BarItemName = btEliminaFirmas.Name
        ' Count - 3 puts the link ahead of the bar's last three links; with fewer than three links
        ' Insert throws.
        ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Insert(ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Count - 3, EliminaFirmas)

        AddHandler btEliminaFirmas.ItemClick, AddressOf EliminaFirmas_ItemClick
        btEnviar.Name = "btEnviar"

        btEnviar.Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/Images/Miscellaneous/Publish_16x16.png"))
        btEnviar.Hint = "Enviar Documento al SOLDEREL"
        ContenedorAplicacion.BarraBotones.Items.Add(btEnviar)

        Dim itEnviar = New BarButtonItemLink
        itEnviar.Name = "ilEnviar"
        itEnviar.BarItemName = btEnviar.Name
        ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Insert(ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Count - 3, itEnviar)

        AddHandler btEnviar.ItemClick, AddressOf btEnviar_ItemClick

    End Sub


    ''' <summary>
    ''' Picks a PDF for the current section while Save is enabled; PostEditor and CloseEditor push
    ''' the new name into the row before it is refreshed. Cancelling the dialog changes nothing.
    ''' </summary>
    Private Sub btFichero_DefaultButtonClick(sender As Object, e As RoutedEventArgs) Handles btFichero.DefaultButtonClick
        If ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim fd As bdCOASVD.FicheroDocumento = CType(gcDesglose.CurrentItem, bdCOASVD.FicheroDocumento)
            Dim fsel As New Microsoft.Win32.OpenFileDialog
            fsel.CheckPathExists = True
            fsel.Filter = ("Documento pdf|*.pdf")
            If fsel.ShowDialog Then
                fd.NombreFichero = fsel.FileName
                tvDesglose.PostEditor()
                tvDesglose.CloseEditor()
                gcDesglose.RefreshRow(tvDesglose.FocusedRowHandle)

            End If
        Else
            DXMessageBox.Show("No se puede modificar el Documento", "Error")
        End If
    End Sub


    ''' <summary>
    ''' Adds a user section after the highest letter, only while Save is enabled and the last
    ''' section is not "Z".
    ''' </summary>
    Private Sub btNuevoElemento_ItemClick(sender As Object, e As ItemClickEventArgs)
        If ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim ult As String
            If ra.FicherosDelDocumento.Count <> 0 Then
                ' Apartado strings are ordered, so Last gives the highest letter, e.g. "C" from
                ' "A", "B", "C".
                ult = ra.FicherosDelDocumento.OrderBy(Function(x) x.Apartado).Last.Apartado
            Else
                ult = ""
            End If
            Select Case ult
                Case "Z"
                    DXMessageBox.Show("No se pueden agregar nuevos elementos al desglose")
                Case Else
                    Dim frm As New dxwNuevoElementoDesglose
                    If frm.ShowDialog = True Then
                        ' The next section letter follows the last one, so "C" gives "D", and an
                        ' empty list starts at "A". "Z" is the last letter allowed.
                        Dim c = If(ult = "", "A"c, Chr(Asc(ult) + 1))
                        ' User sections are optional, have structure id 0 and need no owners'
                        ' signature; the description comes from the dialog, and the new row is
                        ' saved through Estructura on the next save.
                        Dim fd As New bdCOASVD.FicheroDocumento
                        With fd
                            .Apartado = c
                            .Obligatorio = False
                            .Descripcion = frm._Descripcion
                            .idEstructura = 0
                            .RequiereFirmaPropiedades = False
                        End With
                        ra.FicherosDelDocumento.Add(fd)
                        gcDesglose.RefreshData()
                    End If
            End Select
        Else
            DXMessageBox.Show("No se pueden agregar nuevos elementos al desglose")
        End If
    End Sub
End Class
