' Manages how a document is sent and how its signatures are reset. HabilitaDeshabilitaBotones sets
' the toolbar buttons, drag-and-drop and description editing from the editor mode (apCL.Estado)
' and the document's idEstado. The send button saves, checks the document is ready, marks its
' latest file, starts Envios.Enviar and then starts a one-second timer. On each tick the timer
' reads the stored document, reloads the editor when its state has changed, and stops once the
' state is neither 5 nor 6. All handlers work on the Documentos held in apCL.DataContext and share
' the fields dt, disp and Bloqueo.
Imports System.Data.Objects.DataClasses ' Para poder realizar consultas Linq sobre colecciones
Imports PKICOAS
Imports bdCOASVD
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports System.Windows.Threading
Imports System.IO
Imports System.Reflection.BindingFlags
Imports DevExpress.Xpf.Grid
Imports DevExpress.Data.Filtering
Imports tsWPF

Partial Public Class ucDocumento
    Inherits System.Windows.Controls.UserControl
    Implements IApCabLin

    ''' <summary>
    ''' Toolbar items are found by Name in apCL's button bar. FuerzaDeshabilitar turns everything
    ''' off and makes the editor read-only, whatever the state. Otherwise in Modificacion, states 2,
    ''' 10 and 11 allow editing, states 3, 4 and 6 allow only unlocking and sending, and any other
    ''' state turns everything off. Alta enables saving and the tool choice.
    ''' </summary>
    Private Sub HabilitaDeshabilitaBotones(ra As Documentos, Optional FuerzaDeshabilitar As Boolean = False)
        Try
            ' First throws when the bar has no item with this name, and the catch below rethrows
            ' that as a plain Exception.
            Dim btGuardar As BarItem = apCL.ContenedorCL.BarraBotones.Items.Where(Function(mi) mi.Name = "btGuardar").First
            Dim btEliminar As BarItem = apCL.ContenedorCL.BarraBotones.Items.Where(Function(mi) mi.Name = "btEliminar").First
            Dim btDesbloqueaDoc As BarItem = apCL.ContenedorCL.BarraBotones.Items.Where(Function(mi) mi.Name = "btDesbloqueaDoc").First
            If FuerzaDeshabilitar Then
                btGuardar.IsEnabled = False
                btGeneraUnicoPDF.IsEnabled = False
                btDesbloqueaDoc.IsEnabled = False
                btEliminar.IsEnabled = False

                btEnviar.IsEnabled = False
                btLimpiaDestino.IsEnabled = False
                btGeneraUnicoPDF.IsEnabled = False
                btEliminaFichero.IsEnabled = False
                DragDropManagerOrigen.AllowDrag = False
                DragDropManagerDestino.AllowDrag = False
                rbHerramientaExterna.IsEnabled = False
                rbHerramientaSolderel.IsEnabled = False
                teDescripcionOtros.IsReadOnly = True
                apCL.EstableceSoloLectura()
                Exit Sub
            End If

            ' Editor modes other than Modificacion and Alta leave every control as it was.
            Select Case apCL.Estado
                Case EstadosCablin.Modificacion
                    Select Case ra.idEstado
                        ' btEliminar is not set in this branch, so it keeps its previous value;
                        ' the description is editable only when the document allows it.
                        Case 2, 10, 11
                            btGuardar.IsEnabled = True
                            btGeneraUnicoPDF.IsEnabled = True
                            btDesbloqueaDoc.IsEnabled = False
                            btEnviar.IsEnabled = False
                            btLimpiaDestino.IsEnabled = True
                            btGeneraUnicoPDF.IsEnabled = True
                            btEliminaFichero.IsEnabled = True
                            DragDropManagerOrigen.AllowDrag = True
                            DragDropManagerDestino.AllowDrag = True
                            rbHerramientaExterna.IsEnabled = True
                            rbHerramientaSolderel.IsEnabled = True
                            teDescripcionOtros.IsReadOnly = Not ra.DescripcionTipoDocumentoModificable
                        Case 3, 4, 6 ' Bloqueado para enviar
                            btGuardar.IsEnabled = False
                            btGeneraUnicoPDF.IsEnabled = False
                            btDesbloqueaDoc.IsEnabled = True
                            btEnviar.IsEnabled = True
                            btLimpiaDestino.IsEnabled = False
                            btGeneraUnicoPDF.IsEnabled = False
                            btEliminaFichero.IsEnabled = False
                            DragDropManagerOrigen.AllowDrag = False
                            DragDropManagerDestino.AllowDrag = False
                            rbHerramientaExterna.IsEnabled = False
                            rbHerramientaSolderel.IsEnabled = False
                            teDescripcionOtros.IsReadOnly = True
                            apCL.EstableceSoloLectura()
                        Case Else
                            btGuardar.IsEnabled = False
                            btGeneraUnicoPDF.IsEnabled = False
                            btDesbloqueaDoc.IsEnabled = False
                            btEliminar.IsEnabled = False
                            btEnviar.IsEnabled = False
                            btLimpiaDestino.IsEnabled = False
                            btGeneraUnicoPDF.IsEnabled = False
                            btEliminaFichero.IsEnabled = False
                            DragDropManagerOrigen.AllowDrag = False
                            DragDropManagerDestino.AllowDrag = False
                            rbHerramientaExterna.IsEnabled = False
                            rbHerramientaSolderel.IsEnabled = False
                            teDescripcionOtros.IsReadOnly = True
                            apCL.EstableceSoloLectura()
                    End Select
                ' Delete, clear-destination, delete-file and drag-and-drop are not set here, so
                ' they keep earlier values.
                Case EstadosCablin.Alta
                    btGuardar.IsEnabled = True
                    btGeneraUnicoPDF.IsEnabled = True
                    btDesbloqueaDoc.IsEnabled = False
                    btEnviar.IsEnabled = False
                    rbHerramientaExterna.IsEnabled = True
                    rbHerramientaSolderel.IsEnabled = True
                    teDescripcionOtros.IsReadOnly = True
            End Select
            ' Every path except the forced one, which exits above, reaches this check: if any file
            ' is in state Enviado, delete is switched off even when a branch enabled it.
            If btEliminar.IsEnabled Then
                If ra.FicherosColegiados.Where(Function(x) x.idEstado = Estados.EstadosFicheros.Enviado).Count > 0 Then
                    btEliminar.IsEnabled = False
                End If
            End If
        Catch ex As Exception
            ' The new exception keeps the same message and holds the original as InnerException.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The column name is matched in lower case. The value is False when there is no document, when
    ''' the document is in state 10 or 11, when it has no files, or when the signer is not among the
    ''' latest file's Firmantes.
    ''' </summary>
    Private Sub gcFirmas_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs)
        If e.IsGetData Then
            Select Case e.Column.FieldName.ToLower
                Case "hafirmado"
                    Dim ra As Documentos = CType(apCL.DataContext, Documentos)
                    If Not ra Is Nothing Then
                        If Not (ra.idEstado = 10 Or ra.idEstado = 11) Then
                            Dim ficheros As IOrderedEnumerable(Of FicherosColegiados) = ra.FicherosColegiados.OrderBy(Function(f) f.NumeroFichero)
                            If ficheros.Count > 0 Then
                                ' The signer is matched by the row's idColegiado, and only the file
                                ' with the highest NumeroFichero counts. A signature on an earlier
                                ' file shows as not signed.
                                Dim firmas As IEnumerable(Of Firmantes) = ficheros.Last.Firmantes.Where(Function(fi) fi.idColegiado = DirectCast(e.GetListSourceFieldValue("idColegiado"), Integer))   '  Obtenemos el ultimo colegiado que se le ha enviado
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
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The timer is created and given its handler only once, so repeated calls neither add a second
    ''' handler nor restart a running timer. DispatcherTimer ticks on the dispatcher of the thread
    ''' that first calls this method.
    ''' </summary>
    Public Sub IniciarTemporizador()
        disp = System.Windows.Threading.Dispatcher.CurrentDispatcher
        If dt Is Nothing Then
            dt = New DispatcherTimer
            dt.Interval = TimeSpan.FromMilliseconds(1000)
            AddHandler dt.Tick, AddressOf dt_tick
        End If
        If dt.IsEnabled = False Then
            dt.Start()
        End If
    End Sub
    ''' <summary>
    ''' The send goes ahead only when Guardar returns False. The other result is just logged to
    ''' Enviar.log.
    ''' </summary>
    Private Sub btEnviar_ItemClick(sender As Object, e As ItemClickEventArgs)
        Try
            If apCL.Guardar(Nothing, Nothing, False) = False Then
                Dim ra As Documentos = CType(apCL.DataContext, Documentos)
                ' Qué hacer al enviar
                Envios.CompruebaListoEnvio(bd, ra)
                ' Here the latest file is chosen by FechaGeneracion, not NumeroFichero. Last
                ' throws when the document has no files.
                Dim ficheroNumero As FicherosColegiados = ra.FicherosColegiados.OrderBy(Function(x) x.FechaGeneracion).Last
                ficheroNumero.idEstado = Estados.EstadosFicheros.ComunicadoColegio
                ' This second save stores the file's ComunicadoColegio state before Envios.Enviar
                ' runs.
                apCL.Guardar(Nothing, Nothing, False)

                Dim btEliminar As BarItem = apCL.ContenedorCL.BarraBotones.Items.Where(Function(mi) mi.Name = "btEliminar").First
                Dim btDesbloqueaDoc As BarItem = apCL.ContenedorCL.BarraBotones.Items.Where(Function(mi) mi.Name = "btDesbloqueaDoc").First

                btEliminar.IsEnabled = False
                btDesbloqueaDoc.IsEnabled = False

                btEnviar.IsEnabled = False
                ' If the hosting window is not a dxwInicio, the cast throws and the general catch
                ' shows the message with its stack trace.
                Dim win As dxwInicio = CType(Window.GetWindow(Me), dxwInicio)
                Envios.Enviar(win)
                ' Polling starts only after Enviar has returned.
                IniciarTemporizador()
            Else
                Comun.Anadelogtxt("EnviarClick. No enviado al no guardar", Comun.cap.RutaDatos & "Enviar.log")
            End If
        Catch ex2 As TSException
            DXMessageBox.Show(ex2.Message, "Error")
            ' Every TSException is shown to the user; those not tagged ERROR_COMUN are also passed
            ' to ErrorNoControladoApCL.
            If Not TSException.Es(ex2, "ERROR_COMUN") Then
                Comun.ErrorNoControladoApCL(apCL, ex2)
            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message & vbCrLf & ex.StackTrace, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Document states of a send under way, the two the sibling screens poll on (5 and 6: handed to the college
    ''' and being sent); a send that fails, fatally or not, leaves the document in them (Envios).
    ''' </summary>
    Friend Enum EstadoDoc
        DocColEnvl = 5
        DocColEnvlErr = 6
        ''' <summary>
        ''' This member has the same value as DocColEnvlErr, so the tick's test against both amounts
        ''' to one check on state 6.
        ''' </summary>
        DocColEnvlErrNoFatal = 6
    End Enum

    ''' <summary>
    ''' SyncLock Bloqueo lets only one tick body run at a time. Each tick opens its own connection
    ''' and reads the document's stored state by idDocumento. RecargaDocumento runs synchronously on
    ''' the application dispatcher at Send priority.
    ''' </summary>
    Private Sub dt_tick(sender As Object, e As EventArgs)
        ' Deber ejecutarse solo un tick cada vez
        SyncLock Bloqueo
            ' Comprobar que se ha enviado en el server, no buscar pdf
            Dim dta As Documentos = CType(apCL.DataContext, Documentos) ' Obtenemos el documento que se está editando
            '  Traer el estado del BD
            Dim dtb As Documentos
            Using bdt As COASVDEntities = Utilidades.NuevaConexion(Utilidades.bdSOLDEREL, False)
                ' First throws if the document is no longer in the database, and this handler
                ' catches nothing.
                dtb = (From d As Documentos In bdt.Documentos Where d.idDocumento = dta.idDocumento).First
                '      Si ha cambiado, hay que recargarlo
                If dtb.idEstado <> dta.idEstado Then ' Tiene que recargarlo el documento por que ha cambiado de estado
                    ' Recargar el documento
                    Application.Current.Dispatcher.Invoke(New Action(AddressOf RecargaDocumento), DispatcherPriority.Send)
                End If
                ' Example: stored state 5 keeps the timer running; stored state 7 reloads the
                ' editor, because it differs from the in-memory state, and stops the timer.
                If dtb.idEstado <> EstadoDoc.DocColEnvl And dtb.idEstado <> EstadoDoc.DocColEnvlErr And dtb.idEstado <> EstadoDoc.DocColEnvlErrNoFatal Then
                    dt.Stop()
                End If
            End Using
        End SyncLock
    End Sub


    ''' <summary>
    ''' Wraps RefrescaUC with no arguments so it can be passed as an Action to Dispatcher.Invoke.
    ''' </summary>
    Private Sub RecargaDocumento()
        apCL.RefrescaUC()
    End Sub
    ''' <summary>
    ''' Resets the signatures of the latest file: file state 47, cleared signature block and hashes,
    ''' its .fir file deleted, document state 2, every signer marked unsigned. It then saves, drops
    ''' any pending send entry for that file and rebinds the signers grid.
    ''' </summary>
    Private Sub EliminaFirmas_ItemClick(sender As Object, e As ItemClickEventArgs)
        Dim doc As Documentos = CType(apCL.DataContext, Documentos)
        ' The latest file is the one with the highest NumeroFichero, whatever the collection's order.
        Dim fic As FicherosColegiados = doc.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last
        fic.idEstado = 47 'ficherogenerado
        fic.BloqueFirma = Nothing
        fic.HashFichBase1 = ""
        fic.HashFichBase2 = ""

        ' Example: NRL "ABC" and file 7 give DOCUMENTOS_COLEGIADOS\ABC_007.fir. PadLeft pads to
        ' three digits but never shortens longer numbers.
        Dim RutaFichero As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & fic.Documentos.NRL & "_" & fic.NumeroFichero.ToString.PadLeft(3, "0"c) & ".fir"
        If File.Exists(RutaFichero) Then
            File.Delete(RutaFichero)
        End If
        doc.idEstado = 2

        For Each frm As Firmantes In fic.Firmantes
            frm.HaFirmado = False
        Next
        apCL.Guardar(Nothing, Nothing, False, True)
        ' Borramos de la lista de enviados el Fichero que se está firmando, aunque aquí no se debería esperar que hubiese 
        If Not Envios.FicherosEnvios Is Nothing Then
            ' Only the first entry with this file id is removed.
            Dim fe As IEnumerable(Of FicheroEnvio) = Envios.FicherosEnvios.Where(Function(f) f.IdFichero = fic.idFicheroColegiado)
            If fe.Count > 0 Then Envios.FicherosEnvios.Remove(fe.First)
        End If

        ' Clearing ItemsSource first forces the grid to rebind and recompute the unbound hafirmado
        ' column, even when ArqInter is the same collection as before.
        gcFirmas.ItemsSource = Nothing
        gcFirmas.ItemsSource = doc.ArqInter
        apCL.RefrescaUC(False)
    End Sub


End Class
