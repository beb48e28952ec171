' A WPF user control that edits one row of the Documentos table. It gets its entity context from
' ObtieneBD and binds the row to the screen in EstableceDCPrincipal. A new row is either a
' re-added copy of the work's latest registration document or a blank document tied to the work;
' both get one section row per base structure entry of their type. The section list is serialized
' into Estructura before each save, and the toolbar buttons follow the document's idEstado.
' Signing, removing signatures and sending all save first. After a send, a one-second timer polls
' a second database and reloads the control when the stored state differs.
Imports System.Windows
Imports bdCOASVD
Imports tsl5
Imports tsl5.Extensiones
''' <summary>
''' Screen for one document split into lettered sections. It copies data from the work's
''' registration document, signs, sends to SOLDEREL and polls for the processing state.
''' </summary>
Public Class ucDocumentoDesglosado
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Entity context created by ObtieneBD. Queries and saves of this control go through it; the
    ''' polling timer opens its own short-lived connection instead.
    ''' </summary>
    Private bd As COASVDEntities
    ''' <summary>
    ''' The document being edited. EstableceDCPrincipal sets it and makes it the data context, and
    ''' most handlers assume it is already set.
    ''' </summary>
    Private ra As Documentos
    ''' <summary>
    ''' Nothing means a new document. DespuesGuardar fills it with the saved id so that later loads
    ''' take the existing-document branch.
    ''' </summary>
    Friend _idDocumento As Integer?
    ''' <summary>
    ''' Type given to a new document. When an earlier registration document is copied, the copy gets
    ''' this type as well.
    ''' </summary>
    Private _idTipoDocumento As Integer?
    ''' <summary>
    ''' Send button owned by this control. It is added to the container toolbar in
    ''' ContenedorAplicacionEstablecido and enabled by HabilitaDeshabilitaBotones.
    ''' </summary>
    Private btEnviar As New DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' Polling timer, created once by IniciarTemporizador and stopped by dt_tick when the stored
    ''' state leaves the sending states.
    ''' </summary>
    Protected Friend dt As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Dispatcher captured when polling starts; dt_tick runs RecargaDocumento through it.
    ''' </summary>
    Friend disp As System.Windows.Threading.Dispatcher
    ''' <summary>
    ''' Lock taken by dt_tick around each poll.
    ''' </summary>
    Private Bloqueo As New Object
    ''' <summary>
    ''' Work id. It selects the registration documents to copy from, and a blank new document is
    ''' linked to this work.
    ''' </summary>
    Friend idTr As Integer
    ''' <summary>
    ''' Only stores the ids; nothing is read from the database here.
    ''' </summary>
    Public Sub New(ByVal idTrabajo As Integer, Optional ByVal idTipoDocumento As Integer? = Nothing, Optional ByVal idDocumento As Integer? = Nothing)
        MyBase.New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _idTipoDocumento = idTipoDocumento
        _idDocumento = idDocumento
        idTr = idTrabajo
    End Sub

    ''' <summary>
    ''' Key of the open record, for example "DocumentoDesglosado.Nuevo" for a new one or
    ''' "DocumentoDesglosado.57" for document 57.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "DocumentoDesglosado.Nuevo"
            Else
                Return "DocumentoDesglosado." & ra.idDocumento.ToString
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
        'Do Nothing
    End Sub

    Public Overrides Sub EstableceTitulo()
        If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
            docpanel.Caption = "Documento. Nuevo"
        Else
            docpanel.Caption = "Documento " & ra.idDocumento.ToString
        End If
    End Sub

    Public Overrides Sub Cargado()
    End Sub

    ''' <summary>
    ''' Returns Nuevo or Modificado through the function name, set in the branch that runs.
    ''' FuerzaNuevo builds a new document even when an id is known.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        If FuerzaNuevo OrElse _idDocumento Is Nothing Then
            ra = New Documentos
            EstableceDCPrincipal = tsWPF.Comun.EstadosAplicacion.Nuevo
            ' Both references start empty. In EstadoCambiado the payment fields lock only when a
            ' non-empty reference equals the assigned one, so they stay editable.
            ra.ReferenciaPagoAnticipadoAsignada = ""
            ra.ReferenciaPagoAnticipado = ""
            ra.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
            ' Newest documents of this work first. A document matches when it has an NRL and its
            ' type code, compared in lower case, is one of the two registration codes. Unlike the
            ' existing-document branch, an empty NRL still matches here.
            Dim ldoc = (From d In bd.Documentos Where d.NRL IsNot Nothing And d.idTrabajo = idTr And (d.idTipoDocumento IsNot Nothing AndAlso (d.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or d.TiposDocumentos.Codigo.ToLower = "solicitud de registro")) Order By d.idDocumento Descending).ToList

            ' First throws when idTr has no Trabajos row.
            Dim trb = (From t In bd.Trabajos Where t.idTrabajo = idTr).First
            If ldoc.Count > 0 Then
                'cogemos de la solicitud de registro lo que queramos
                'la referencia de pago anticipado
                'de momento no la generamos
                ldoc.First.ArqInter.Load()
                ldoc.First.Colaboradores.Load()
                ldoc.First.Propiedades.Load()
                ' The loaded source entity itself becomes the new document rather than a fresh
                ' object.
                ra = ldoc.First
                ra.idTipoDocumento = _idTipoDocumento
                If _idTipoDocumento IsNot Nothing Then
                    ra.TiposDocumentos = bd.TiposDocumentos.First(Function(x) x.idTipoDocumento = _idTipoDocumento.Value)
                End If

                ' Clears visa, file, payment, state, NRL and verification data so the copy carries
                ' none of the source's processing results.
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
                ' Marking the entity and each loaded child as Added makes the next save insert
                ' them as new rows instead of updating the source document.
                bd.ObjectStateManager.ChangeObjectState(ra, EntityState.Added)
                For Each ArqInter In ra.ArqInter
                    bd.ObjectStateManager.ChangeObjectState(ArqInter, EntityState.Added)
                Next
                For Each Propiedades In ra.Propiedades
                    bd.ObjectStateManager.ChangeObjectState(Propiedades, EntityState.Added)
                Next
                For Each Colaborador In ra.Colaboradores
                    bd.ObjectStateManager.ChangeObjectState(Colaborador, EntityState.Added)
                Next
            Else
                ' No registration document exists: the empty document is only linked to the work.
                ra.idTrabajo = trb.idTrabajo
                ra.Trabajos = trb
            End If

            ' Runs for both new-document paths. First throws when no type has the requested id.
            ra.NRL = Nothing
            ra.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
            ra.TiposDocumentos = (From x In bd.TiposDocumentos Where x.idTipoDocumento = _idTipoDocumento).First
            ra.idTipoDocumento = _idTipoDocumento
            Dim ListaFitxers As New List(Of FicheroDocumento)
            ' One section per base structure entry of the type, ordered by Apartado. For example,
            ' entries C, A and B give sections A, B, C. The list replaces any sections the copied
            ' document had.
            For Each desDoc In (From e In ra.TiposDocumentos.EstructuraDocumentoBase Order By e.Apartado)
                Dim ficheroD As New FicheroDocumento
                With ficheroD
                    .Apartado = desDoc.Apartado
                    .Obligatorio = desDoc.Obligatorio
                    .Descripcion = desDoc.Descripcion
                    .idEstructura = desDoc.idEstructura
                    .RequiereFirmaPropiedades = desDoc.RequiereFirmaPropiedades
                End With
                ListaFitxers.Add(ficheroD)
            Next
            ra.FicherosDelDocumento = ListaFitxers
        Else
            ' Existing document. First throws when the id is not found.
            ra = (From x In bd.Documentos Where x.idDocumento = _idDocumento).First
            EstableceDCPrincipal = tsWPF.Comun.EstadosAplicacion.Modificado
            ' A document in state 4 that has no colegiado files is set back to state 2.
            If ra.FicherosColegiados.Count = 0 AndAlso ra.idEstado = 4 Then
                ra.idEstado = 2
            End If
            Dim trb = ra.Trabajos
            ' A document with no interveners gets new copies of the interveners, collaborators and
            ' properties of the latest other registration document of its work. Only documents with a
            ' non-empty NRL count. The copies are tied to this document's id, and the source rows
            ' stay unchanged.
            If ra.ArqInter.Count = 0 Then
                Dim ldoc = (From d In ra.Trabajos.Documentos Where d.idDocumento <> ra.idDocumento AndAlso d.idTipoDocumento IsNot Nothing AndAlso d.NRL IsNot Nothing AndAlso d.NRL <> "" AndAlso (d.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or d.TiposDocumentos.Codigo.ToLower = "solicitud de registro") Order By d.idDocumento Descending).ToList
                If ldoc.Count > 0 Then
                    Dim Doc = ldoc.First
                    For Each Interveniente In Doc.ArqInter
                        Dim m_ArqInter = New ArqInter
                        m_ArqInter.idColegiado = Interveniente.idColegiado
                        m_ArqInter.idDocumento = ra.idDocumento
                        m_ArqInter.idSdad = Interveniente.idSdad
                        m_ArqInter.idTipoIntervencion = Interveniente.idTipoIntervencion
                        m_ArqInter.PorcentajeCOOSS = Interveniente.PorcentajeCOOSS
                        m_ArqInter.PorcentajeDIREEJEC = Interveniente.PorcentajeDIREEJEC
                        m_ArqInter.PorcentajeDIREOBRA = Interveniente.PorcentajeDIREOBRA
                        m_ArqInter.PorcentajeESSEBSS = Interveniente.PorcentajeESSEBSS
                        m_ArqInter.PorcentajeFUNICA = Interveniente.PorcentajeFUNICA
                        m_ArqInter.PorcentajeIntervencion = Interveniente.PorcentajeIntervencion
                        m_ArqInter.PorcentajePBASICO = Interveniente.PorcentajePBASICO
                        m_ArqInter.PorcentajePEJECUCION = Interveniente.PorcentajePEJECUCION
                        m_ArqInter.PorcentajePROYECTO = Interveniente.PorcentajePROYECTO
                        m_ArqInter.TipoIntervencionHP = Interveniente.TipoIntervencionHP
                        ra.ArqInter.Add(m_ArqInter)
                    Next
                    For Each Colaborador In Doc.Colaboradores
                        Dim m_Colaboradores = New Colaboradores
                        m_Colaboradores.DescripcionTrabajo = Colaborador.DescripcionTrabajo
                        m_Colaboradores.idDocumento = ra.idDocumento
                        m_Colaboradores.idEntidad = Colaborador.idEntidad
                        ra.Colaboradores.Add(m_Colaboradores)
                    Next
                    For Each Propiedad In Doc.Propiedades
                        Dim m_Propiedad = New Propiedades
                        m_Propiedad.idEntidad = Propiedad.idEntidad
                        m_Propiedad.Participacion = Propiedad.Participacion
                        m_Propiedad.idDocumento = ra.idDocumento
                        ra.Propiedades.Add(m_Propiedad)
                    Next
                End If
            End If
        End If

        ' Work-level groups bind to the work; the remaining fields and grids bind to the document
        ' and its collections.
        tbEstado.DataContext = ra
        lgLocalizacion.DataContext = ra.Trabajos
        lgDatosIdentificativos.DataContext = ra.Trabajos
        teNRL.DataContext = ra
        teNED.DataContext = ra
        teClaveDescarga.DataContext = ra
        gcFirmas.ItemsSource = ra.ArqInter
        gcficheroscolegiados.ItemsSource = ra.FicherosColegiados
        gcDesglose.ItemsSource = ra.FicherosDelDocumento
        ' With a non-zero idColegiado, the colegio files come from Comun.ObtieneFicherosDocumento
        ' for that colegiado's NIF. Otherwise the document's own colegio files are listed, except
        ' those whose HASH is "NO DISPONIBLE".
        If idColegiado <> 0 Then
            Dim NIFULC = (From x In bd.Colegiados Where x.idColegiado = idColegiado).First.NIF
            gcFicherosColegio.ItemsSource = Comun.ObtieneFicherosDocumento(ra, NIFULC)
        Else
            gcFicherosColegio.ItemsSource = (From X In ra.FicherosColegio Where X.HASH <> "NO DISPONIBLE").ToList
        End If

        ' Work of type TIPTRA.VISADO has no advance payment, so that group is hidden. Other work
        ' shows the expedient as a SOLDEREL registry number.
        If ra.Trabajos.Enumeraciones.Codigo = "TIPTRA.VISADO" Then
            lgDatosPago.Visibility = Windows.Visibility.Collapsed
        Else
            liExpedienteDoc.Label = "Nº Registro SOLDEREL:"
        End If

        Me.DataContext = ra
        Return EstableceDCPrincipal
    End Function

    ''' <summary>
    ''' Each call opens a new connection to the first configured database and replaces bd.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
        Return bd
    End Function

    ''' <summary>
    ''' Creating records from the toolbar is off. New documents come only through the constructor,
    ''' and ContenedorAplicacionEstablecido also removes the ilNuevo link.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        Dim Permisos As New tsWPF.Permisos

        Permisos.Consultar = True
        Permisos.Eliminar = True
        Permisos.Modificar = True
        Permisos.Otros = True
        Permisos.Nuevos = False

        Return Permisos
    End Function

    ''' <summary>
    ''' Keeping the saved id makes a later reload open this record instead of building another new
    ''' one.
    ''' </summary>
    Private Sub ucDocumentoDesglosado_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        _idDocumento = ra.idDocumento
    End Sub

    ''' <summary>
    ''' The section list edited in gcDesglose is written into Estructura before every save, so it is
    ''' stored with the document.
    ''' </summary>
    Private Sub ucDocumentoDesglosado_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar
        ra.Estructura = tsl5.Utilidades.Serializar(ra.FicherosDelDocumento)
    End Sub

    ''' <summary>
    ''' Grid cell links, chosen by lower-case column name. The first three columns belong to
    ''' colegiado file rows and the rest to colegio file rows. For file name and copy columns, the
    ''' opener depends on the file's type code, and GuardarCopia is True only for the copy column.
    ''' Any other type code does nothing.
    ''' </summary>
    Private Sub ucDocumentoDesglosado_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Select Case Celda.Column.FieldName.ToLower
            Case "verdocumento"
                Dim fic As FicherosColegiados = Celda.RowData.Row
                Comun.AbreFicheroColegiado(fic, False)
            Case "verdocumentacionadjunta"
                Dim fic As FicherosColegiados = Celda.RowData.Row
                Comun.AbreFicheroColegiado(fic, True)
            Case "veracusederecibo"
                Dim fic As FicherosColegiados = Celda.RowData.Row
                Comun.AbreAcuseRecibo(fic)
            Case "veracusevisadorecibido"
                Dim fic As FicherosColegio = Celda.RowData.Row
                Comun.AbreAcuseVisadoRecibido(fic)
            Case "nombrefichero", "guardarunacopia"
                Dim fic As FicherosColegio = Celda.RowData.Row
                Dim GuardarCopia = (Celda.Column.FieldName.ToLower = "guardarunacopia")
                Select Case fic.Enumeraciones.Codigo
                    Case "TFCOAS.DOCVIS"
                        Comun.AbreFicheroColegio(fic.idFicheroColegio, GuardarCopia)
                    Case "TFCOAS.FRA"
                        Comun.AbreFactura(bd, fic.idFicheroColegio, GuardarCopia)
                    Case "TFCOAS.NV"
                        Comun.AbreNotaVisado(bd, fic.idFicheroColegio, GuardarCopia)
                    Case "TFCOAS.AC"
                        Comun.AbreAvisoCobro(bd, fic.idFicheroColegio, GuardarCopia)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Removing signatures always acts on the highest-numbered colegiado file; Last throws when there is
    ''' none. The file goes to state 47, its signature block and hashes are cleared, its .fir file
    ''' is deleted, the document returns to state 2 and every signer of that file is marked as not
    ''' signed.
    ''' </summary>
    Private Sub EliminaFirmas_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim fichl As FicherosColegiados = ra.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last
        fichl.idEstado = 47
        fichl.BloqueFirma = Nothing
        fichl.HashFichBase1 = ""
        fichl.HashFichBase2 = ""
        ' For NRL 1234 and file 7 this is cap.RutaDatos followed by
        ' DOCUMENTOS_COLEGIADOS\1234_007.fir, because the number is padded to three digits.
        Dim RutaFichFirmado = cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & fichl.Documentos.NRL & "_" & fichl.NumeroFichero.ToString.PadLeft(3, "0") & ".fir"
        If IO.File.Exists(RutaFichFirmado) Then
            IO.File.Delete(RutaFichFirmado)
        End If

        ra.idEstado = 2

        For Each f In fichl.Firmantes
            f.HaFirmado = False
        Next

        ' The cleared signatures are saved before the file is dropped from the send list and the
        ' grid is rebound.
        Guardar(Nothing, Nothing, False, True, 0)

        ' Drops this file's entry from FicherosEnvios, matched on idFichero, when one exists.
        If FicherosEnvios IsNot Nothing Then
            Dim actif = (From f In FicherosEnvios Where f.idFichero = fichl.idFicheroColegiado)
            If actif.Count > 0 Then
                FicherosEnvios.Remove(actif.First)
            End If
        End If

        ' Clearing and resetting ItemsSource makes the grid recompute the unbound HaFirmado column
        ' from the cleared signers.
        gcFirmas.ItemsSource = Nothing
        gcFirmas.ItemsSource = ra.ArqInter
    End Sub

    ''' <summary>
    ''' The send goes ahead only when Guardar returns False, the same test Firmar_Click uses. The
    ''' steps are: check readiness, mark the newest file by FechaGeneracion as ComunicadoColegio,
    ''' save, disable delete, unlock and send, send through the main window, then start polling.
    ''' </summary>
    Private Sub btEnviar_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            If Not Guardar(Nothing, Nothing, False, True, 0) Then
                CompruebaListoEnvio(bd, ra)
                ra.FicherosColegiados.OrderBy(Function(x) x.FechaGeneracion).Last.idEstado = Estados.EstadosFicheros.ComunicadoColegio
                Guardar(Nothing, Nothing, False, True, 0)
                ' First throws if these buttons are absent; btDesbloqueaDoc is added in
                ' ContenedorAplicacionEstablecido.
                Dim btElim = Me.ContenedorAplicacion.BarraBotones.Items.Where(Function(mi) mi.Name = "btEliminar").First
                Dim btDesblq = Me.ContenedorAplicacion.BarraBotones.Items.Where(Function(mi) mi.Name = "btDesbloqueaDoc").First
                btElim.IsEnabled = False
                btDesblq.IsEnabled = False
                btEnviar.IsEnabled = False
                Dim vpr As dxwInicio = Windows.Window.GetWindow(Me)
                Enviar(vpr)
                IniciarTemporizador()

            Else
                Anadelogtxt("EnviarClick. No enviado al no guardar", cap.RutaDatos & "Enviar.log")
            End If
        Catch ex As PKICOAS.TSException
            ' A TSException with code ERROR_COMUN is only shown to the user; any other one is also
            ' passed to ErrorNoControladoAp.
            If Not PKICOAS.TSException.Es(ex, "ERROR_COMUN", PKICOAS.TSException.ModoBusquedaEnum.Codigo) Then
                ErrorNoControladoAp(Me, ex)
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message & vbNewLine & ex.StackTrace, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Each tick reads the document's stored state from the SOLDEREL database. If it differs from
    ''' ra.idEstado, the control reloads through the dispatcher. Polling stops when the stored state
    ''' is neither DocumentoEnEnvio nor ComunicadoColegio. For example, a change from
    ''' DocumentoEnEnvio to any other state reloads once and then stops the timer.
    ''' </summary>
    Private Sub dt_tick(sender As Object, e As EventArgs)
        SyncLock Bloqueo
            Using bda = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
                Dim dta = (From d In bda.Documentos Where d.idDocumento = ra.idDocumento).First
                If dta.idEstado <> ra.idEstado Then
                    disp.Invoke(AddressOf RecargaDocumento, System.Windows.Threading.DispatcherPriority.Send)
                End If
                If dta.idEstado <> Estados.EstadosDocumento.DocumentoEnEnvio AndAlso dta.idEstado <> Estados.EstadosDocumento.ComunicadoColegio Then
                    dt.Stop()
                End If
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Must be called on the UI thread, since the dispatcher captured here runs the reloads. The
    ''' timer and its single Tick handler are created only once, so repeated calls neither add
    ''' handlers nor restart a running timer.
    ''' </summary>
    Public Sub IniciarTemporizador()
        disp = System.Windows.Threading.Dispatcher.CurrentDispatcher

        If dt Is Nothing Then

            dt = New System.Windows.Threading.DispatcherTimer()

            dt.Interval = TimeSpan.FromMilliseconds(1000)

            AddHandler dt.Tick, AddressOf dt_tick

        End If

        If dt.IsEnabled = False Then
            dt.Start()

        End If

    End Sub

    Private Sub RecargaDocumento()
        RefrescaUC(True, False)
    End Sub

    ''' <summary>
    ''' Nuevo resets the state to 2 and the creation date. Modificado locks or unlocks the payment
    ''' fields, updates the buttons, and starts polling when the document has colegiado files and
    ''' either FicherosEnvios exists or the newest file is in ComunicadoColegio.
    ''' </summary>
    Private Sub ucDocumentoDesglosado_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        Try
            Select Case EstadoNuevo
                Case tsWPF.Comun.EstadosAplicacion.Nuevo
                    ra.idEstado = 2
                    ra.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                    HabilitaDeshabilitaBotones(ra, False)
                Case tsWPF.Comun.EstadosAplicacion.Modificado
                    ' Reference "R1" with assigned "R1" locks both fields; an empty reference, or
                    ' one differing from the assigned value, leaves them editable.
                    If ra.ReferenciaPagoAnticipado <> "" And ra.ReferenciaPagoAnticipado = ra.ReferenciaPagoAnticipadoAsignada Then
                        teReferenciaPagoAnticipado.IsReadOnly = True
                        teImportePagoAnticipado.IsReadOnly = True
                    Else
                        teReferenciaPagoAnticipado.IsReadOnly = False
                        teImportePagoAnticipado.IsReadOnly = False
                    End If
                    HabilitaDeshabilitaBotones(ra, False)
                    Dim ulfich As IOrderedEnumerable(Of FicherosColegiados) = ra.FicherosColegiados.OrderBy(Function(x) x.FechaGeneracion)
                    If ulfich.Count > 0 Then
                        If FicherosEnvios IsNot Nothing Then
                            Dim actif = (From f In FicherosEnvios Where f.idFichero = ulfich.Last.idFicheroColegiado)
                            IniciarTemporizador()
                        ElseIf ulfich.Last.idEstado.Value = Estados.EstadosFicheros.ComunicadoColegio Then
                            IniciarTemporizador()
                        End If
                    End If
            End Select
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error en EstadoCambiado")
        End Try
    End Sub

    ''' <summary>
    ''' Button rules when editing: states 2, 10 and 11 allow saving and choosing files; states 3, 4
    ''' and 6 allow unlocking and sending; any other state disables everything and calls
    ''' EstableceSoloLectura. In the first two groups the delete button keeps its earlier state. A
    ''' new document can only be saved.
    ''' </summary>
    Private Sub HabilitaDeshabilitaBotones(ra As Documentos, Optional FuerzaDeshabilitar As Boolean = False)
        Try
            Dim btGuardar = Me.ContenedorAplicacion.BarraBotones.Items.Where(Function(mi) mi.Name = "btGuardar").First
            Dim btElim = Me.ContenedorAplicacion.BarraBotones.Items.Where(Function(mi) mi.Name = "btEliminar").First
            Dim btDesblq = Me.ContenedorAplicacion.BarraBotones.Items.Where(Function(mi) mi.Name = "btDesbloqueaDoc").First

            If FuerzaDeshabilitar Then
                btGuardar.IsEnabled = False
                btDesblq.IsEnabled = False
                btElim.IsEnabled = False
                btEnviar.IsEnabled = False
                MyBase.EstableceSoloLectura(False)
            Else
                Select Case Estado
                    Case tsWPF.Comun.EstadosAplicacion.Modificado
                        Select Case ra.idEstado
                            Case 2, 10, 11
                                btGuardar.IsEnabled = True
                                btDesblq.IsEnabled = False
                                btEnviar.IsEnabled = False
                                btFichero.IsEnabled = True
                            Case 3, 4, 6
                                btGuardar.IsEnabled = False
                                btDesblq.IsEnabled = True
                                btEnviar.IsEnabled = True
                                btFichero.IsEnabled = False
                            Case Else
                                btGuardar.IsEnabled = False
                                btDesblq.IsEnabled = False
                                btElim.IsEnabled = False
                                btEnviar.IsEnabled = False
                                MyBase.EstableceSoloLectura(False)
                        End Select
                    Case tsWPF.Comun.EstadosAplicacion.Nuevo
                        btGuardar.IsEnabled = True
                        btDesblq.IsEnabled = False
                        btEnviar.IsEnabled = False
                End Select

            End If
            ' Whatever the state, delete is turned off once any colegiado file has reached
            ' Enviado.
            If btElim.IsEnabled AndAlso (From x In ra.FicherosColegiados Where x.idEstado = Estados.EstadosFicheros.Enviado).Count > 0 Then
                btElim.IsEnabled = False
            End If
        Catch ex As Exception
            ' Errors are rethrown wrapped, with the original as the inner exception.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' HaFirmado is an unbound column. It shows the row colegiado's HaFirmado in the Firmantes of
    ''' the highest-numbered colegiado file, and False when the document is in state 10 or 11, there
    ''' are no files, or the colegiado is not a signer of that file.
    ''' </summary>
    Private Sub gcFirmas_CustomUnboundColumnData(sender As Object, e As DevExpress.Xpf.Grid.GridColumnDataEventArgs)
        If e.IsGetData Then
            Dim SenseFir As Boolean?
            Select Case e.Column.FieldName.ToLower
                Case "hafirmado"
                    If ra IsNot Nothing Then
                        SenseFir = Not (ra.idEstado = 10 OrElse ra.idEstado = 11)
                        If SenseFir Then
                            Dim listaFC = ra.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero)
                            If listaFC.Count > 0 Then
                                Dim firmas = listaFC.Last.Firmantes.Where(Function(f) f.idColegiado = DirectCast(e.GetListSourceFieldValue("idColegiado"), Integer))
                                If firmas.Count > 0 Then
                                    e.Value = firmas.First.HaFirmado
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

                Case Else

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Opens the section's file with its default program; an empty or missing path does nothing.
    ''' </summary>
    Private Sub VerDocumento(sender As Object, e As RoutedEventArgs)
        Dim fich As FicheroDocumento = gcDesglose.CurrentItem
        If fich.NombreFichero.NothingAVacio <> "" Then
            If IO.File.Exists(fich.NombreFichero) Then
                Process.Start(fich.NombreFichero)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only when saving is enabled, clears the current section's file and commits the edit so the
    ''' row shows the change.
    ''' </summary>
    Private Sub CancelarDocumento(sender As Object, e As RoutedEventArgs)
        If ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim fich As FicheroDocumento = gcDesglose.CurrentItem
            If fich.NombreFichero.NothingAVacio <> "" Then
                fich.NombreFichero = ""
                tvDesglose.CommitEditing()
                gcDesglose.RefreshRow(tvDesglose.FocusedRowHandle)
            End If
        Else
            DevExpress.Xpf.Core.DXMessageBox.Show("No se puede modificar la Solicitud.", "Error")
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Re-entry guard: a click while a signature is in progress is ignored. The Finally block
    ''' resets it even after an error.
    ''' </summary>
    Private Firmando As Boolean

    ''' <summary>
    ''' Saves, creates the record of the file to sign, checks NTL and NRL, signs the ZIP for the NIF
    ''' of the colegiado in the focused signer row, then saves again. The focused row must be an
    ''' ArqInter.
    ''' </summary>
    Private Sub Firmar_Click(sender As Object, e As RoutedEventArgs)
        If Not Firmando Then
            Firmando = True
            Try
                If Not Guardar(Nothing, Nothing, True, True, 0) Then
                    EnlacePKI.GenerarRegistroFicheroAFirmar(ra, bd)
                    EnlacePKI.CompruebaNTLyNRL(bd, ra, DirectCast(gcFirmas.GetFocusedRow, ArqInter).Colegiados.NIF)
                    EnlacePKI.FirmarZIP(bd, Me, ra, DirectCast(gcFirmas.GetFocusedRow, ArqInter).Colegiados.NIF)
                    Guardar(Nothing, Nothing, True, True, 0)
                End If
            Catch ex As Exception
                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
            Finally
                Firmando = False
            End Try

        End If
    End Sub


    ''' <summary>
    ''' Replaces the toolbar's new-record link with the unlock and send buttons, each inserted three
    ''' positions before the end of the first bar. With 10 links, unlock goes to index 7; the count
    ''' then becomes 11, so send goes to index 8, right after it. Other handlers find these buttons
    ''' by name.
    ''' </summary>
    Private Sub ucDocumentoDesglosado_ContenedorAplicacionEstablecido() Handles Me.ContenedorAplicacionEstablecido
        Dim ilNuevo = Me.ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Where(Function(it) it.Name = "ilNuevo").First
        Me.ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Remove(ilNuevo)

        Dim btDesbloqueaDocumento As New DevExpress.Xpf.Bars.BarButtonItem
        btDesbloqueaDocumento.Name = "btDesbloqueaDoc"
        Dim Stream As New IO.MemoryStream
        My.Resources.remove_signature_icon.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
        btDesbloqueaDocumento.Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Resources/remove-signature-icon.png"))
        btDesbloqueaDocumento.Hint = "Elimina Firmas (Desbloquea documento ya firmado (elimina firmas)"
        Me.ContenedorAplicacion.BarraBotones.Items.Add(btDesbloqueaDocumento)
        Dim linkDesbloquea = New DevExpress.Xpf.Bars.BarButtonItemLink
        linkDesbloquea.Name = "ilDesbloqueaDoc"
        linkDesbloquea.BarItemName = btDesbloqueaDocumento.Name
        Me.ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Insert(Me.ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Count - 3, linkDesbloquea)
        AddHandler btDesbloqueaDocumento.ItemClick, AddressOf EliminaFirmas_ItemClick

        btEnviar.Name = "btEnviar"
        btEnviar.Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/Images/Miscellaneous/Publish_16x16.png"))
        btEnviar.Hint = "Enviar Documento al SOLDEREL"
        Me.ContenedorAplicacion.BarraBotones.Items.Add(btEnviar)
        Dim linkEnviar = New DevExpress.Xpf.Bars.BarButtonItemLink
        linkEnviar.Name = "ilEnviar"
        linkEnviar.BarItemName = btEnviar.Name
        Me.ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Insert(Me.ContenedorAplicacion.BarraBotones.Bars(0).ItemLinks.Count - 3, linkEnviar)
        AddHandler btEnviar.ItemClick, AddressOf btEnviar_ItemClick

    End Sub

    ''' <summary>
    ''' Only when saving is enabled, lets the user choose a PDF for the current section. PostEditor
    ''' and CloseEditor push the new path into the row before it is refreshed.
    ''' </summary>
    Private Sub btFichero_DefaultButtonClick(sender As Object, e As RoutedEventArgs) Handles btFichero.DefaultButtonClick
        If ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim fich As FicheroDocumento = gcDesglose.CurrentItem
            Dim ofd As New Microsoft.Win32.OpenFileDialog
            ofd.CheckPathExists = True
            ofd.Filter = "Documento pdf|*.pdf"
            If ofd.ShowDialog Then
                fich.NombreFichero = ofd.FileName
                tvDesglose.PostEditor()
                tvDesglose.CloseEditor()
                gcDesglose.RefreshRow(tvDesglose.FocusedRowHandle)
            End If
        Else
            DevExpress.Xpf.Core.DXMessageBox.Show("No se puede modificar la Solicitud.", "Error")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Adds an optional section with no structure id and the next letter after the highest
    ''' Apartado: C gives D, and an empty list gives A. Once Z exists, or saving is disabled, no
    ''' section can be added.
    ''' </summary>
    Private Sub btNuevoElemento_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        If ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim ultApart As String = ""
            ultApart = If(ra.FicherosDelDocumento IsNot Nothing AndAlso ra.FicherosDelDocumento.Count > 0, ra.FicherosDelDocumento.OrderBy(Function(x) x.Apartado).Last.Apartado, "")

            If ultApart <> "Z" Then
                Dim dlg_newel As New dxwNuevoElementoDesglose
                If dlg_newel.ShowDialog Then
                    ' Asc of the first character plus one, so "C" becomes "D".
                    Dim nextapart = If(ultApart = "", "A"c, Chr(Asc(ultApart) + 1))
                    Dim ficheroD As New FicheroDocumento
                    With ficheroD
                        .Apartado = nextapart
                        .Obligatorio = False
                        .Descripcion = dlg_newel._Descripcion
                        .idEstructura = Nothing
                        .RequiereFirmaPropiedades = False
                    End With
                    ra.FicherosDelDocumento.Add(ficheroD)
                    gcDesglose.RefreshData()
                End If
            Else
                DevExpress.Xpf.Core.DXMessageBox.Show("No se pueden agregar nuevos elementos al desglose")
            End If
        Else
            DevExpress.Xpf.Core.DXMessageBox.Show("No se pueden agregar nuevos elementos al desglose")
            Exit Sub
        End If
    End Sub

End Class
