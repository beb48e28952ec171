' Drives the signing and sending part of a document editor. It turns toolbar buttons on or off
' from the edit mode and the document's numeric state, and fills the signed column of the signers
' grid from the latest file. It also starts a send and clears signatures. After a send, a
' one-second DispatcherTimer reads the document's stored state through a separate connection,
' reloads the control when that state differs and stops once it leaves the sending states. The
' shared state is the document in apCL.DataContext, the bd context, the lock Bloqueo and the timer
' fields dt and disp.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.Docking
Imports DevExpress.Mvvm.UI
Imports DevExpress.Xpf.Bars
Imports System.IO
Imports System.Threading
Imports System.Windows

Partial Public Class ucComEncargo
    Inherits System.Windows.Controls.UserControl
    Implements IApCabLin


    '##FIRMA

#Region "PROPIEDADES"
    ''' <summary>
    ''' Sets Guardar, Eliminar, Enviar, btDesbloqueaDoc and the item named btGenerarPDF, held here
    ''' as btEliminaFirmas. FuerzaDeshabilitar turns all five off and makes the view read-only,
    ''' whatever the state.
    ''' </summary>
    Private Sub HabilitaDeshabilitaBotones(ra As bdCOASVD.Documentos, Optional FuerzaDeshabilitar As Boolean = False)
        Try
            ' First throws when no toolbar item has the name, and the Catch below rethrows it.
            Dim btEliminaFirmas = apCL.ContenedorCL.BarraBotones.Items _
              .Where(Function(mi) mi.Name = "btGenerarPDF").First

            Dim btDesbloqueaDoc = apCL.ContenedorCL.BarraBotones.Items _
             .Where(Function(mi) mi.Name = "btDesbloqueaDoc").First

            If FuerzaDeshabilitar Then
                apCL.ContenedorCL.btGuardar.IsEnabled = False
                btEliminaFirmas.IsEnabled = False
                btDesbloqueaDoc.IsEnabled = False
                apCL.ContenedorCL.btEliminar.IsEnabled = False
                btEnviar.IsEnabled = False
                apCL.EstableceSoloLectura()
            Else

                ' Only Consulta and Modificacion are handled; any other apCL.Estado leaves every
                ' button as it was. Eliminar is switched off only in the Else branch of Consulta
                ' and is otherwise left unchanged.
                Select Case apCL.Estado
                    Case EstadosCablin.Consulta
                        ' In Consulta, state 3 allows save and unlock but stays read-only. States
                        ' 2, 10 and 11 allow save and signature clearing and are not made
                        ' read-only. States 4 and 6 allow unlock and send and are read-only. Any
                        ' other state disables everything.
                        Select Case ra.idEstado
                            Case 3 'Desbloqueado
                                apCL.ContenedorCL.btGuardar.IsEnabled = True
                                btEliminaFirmas.IsEnabled = False
                                btDesbloqueaDoc.IsEnabled = True
                                btEnviar.IsEnabled = False
                                apCL.EstableceSoloLectura()
                            Case 2, 10, 11 'Bloqueado, Borrado
                                    apCL.ContenedorCL.btGuardar.IsEnabled = True
                                    btEliminaFirmas.IsEnabled = True
                                    btDesbloqueaDoc.IsEnabled = False
                                    btEnviar.IsEnabled = False
                            Case 4, 6 ' 'Listo para Enviar  , Enviado
                            apCL.ContenedorCL.btGuardar.IsEnabled = False
                            btEliminaFirmas.IsEnabled = False
                            btDesbloqueaDoc.IsEnabled = True
                            btEnviar.IsEnabled = True
                            apCL.EstableceSoloLectura()
                        Case Else
                            apCL.ContenedorCL.btGuardar.IsEnabled = False
                            btEliminaFirmas.IsEnabled = False
                            btDesbloqueaDoc.IsEnabled = False
                            apCL.ContenedorCL.btEliminar.IsEnabled = False
                            btEnviar.IsEnabled = False
                            apCL.EstableceSoloLectura()
                    End Select
                    ' In edit mode, save and signature clearing are on and send and unlock are
                    ' off, whatever idEstado holds.
                    Case EstadosCablin.Modificacion
                        apCL.ContenedorCL.btGuardar.IsEnabled = True
                        btEliminaFirmas.IsEnabled = True
                        btDesbloqueaDoc.IsEnabled = False
                        btEnviar.IsEnabled = False
                End Select

            End If

            ' Runs after either branch. Eliminar stays enabled only while no colegiado file is in
            ' the Enviado state, so one sent file out of three disables it.
            If apCL.ContenedorCL.btEliminar.IsEnabled AndAlso ra.FicherosColegiados.Where(Function(x) x.idEstado = bdCOASVD.Estados.EstadosFicheros.Enviado).Count > 0 Then apCL.ContenedorCL.btEliminar.IsEnabled = False
        Catch ex As Exception
            ' Keeps the message and passes the original as InnerException to the caller.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub
#End Region

#Region "ARQUITECTURA INTERNA"
    ''' <summary>
    ''' Supplies only the unbound hafirmado column. The field name is lowercased, so its casing in
    ''' the grid does not matter.
    ''' </summary>
    Private Sub gcFirmas_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs)

        If e.IsGetData Then


            Select Case e.Column.FieldName.ToLower

                Case "hafirmado"


                    Dim ra = CType(apCL.DataContext, bdCOASVD.Documentos)
                    If Not ra Is Nothing Then

                        ' In states 10 and 11, every row shows not signed.
                        If (Not ra.idEstado = 10) AndAlso (Not ra.idEstado = 11) Then


                            ' Only the file with the highest NumeroFichero counts. With files 1
                            ' and 2, a colegiado who signed file 1 but not file 2 shows False.
                            Dim fc = ra.FicherosColegiados.OrderBy(Function(f) f.NumeroFichero)

                            If fc.Count > 0 Then

                                ' Matches the row's idColegiado against that file's signers. A
                                ' colegiado who is not among them shows False.
                                Dim fr = fc.Last.Firmantes.Where(Function(f) f.idColegiado = e.GetListSourceFieldValue("idColegiado"))

                                If fr.Count > 0 Then
                                    e.Value = fr.First.HaFirmado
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
#End Region

    '**************************************************************************************************+
    '*   IniciarTemporizador
    '
    '   Instanciamiento del Timer y evento Tick
    '*************************************************************************************************+

    Public Sub IniciarTemporizador()
        ' Records the calling thread's dispatcher; dt_tick runs RecargaDocumento through it.
        disp = Windows.Threading.Dispatcher.CurrentDispatcher
        ' The timer and its Tick handler are created once, so later calls only restart it and
        ' never attach the handler twice.
        If dt Is Nothing Then
            dt = New System.Windows.Threading.DispatcherTimer
            dt.Interval = System.TimeSpan.FromMilliseconds(1000)
            AddHandler dt.Tick, AddressOf dt_tick
        End If

        ' Repeated sends do not restart a timer that is already running.
        If Not dt.IsEnabled Then dt.Start()
    End Sub

    '**************************************************************************************************+
    '*   Enviar encargo
    '
    '   Inicio del envio del documento
    '*************************************************************************************************+
    Private Sub btEnviar_ItemClick(sender As Object, e As ItemClickEventArgs)


        Dim ra = CType(apCL.DataContext, bdCOASVD.Documentos)
        ' Picks the latest file by FechaGeneracion, not NumeroFichero. Last throws when the
        ' document has no files.
        Dim fcE = ra.FicherosColegiados.OrderBy(Function(x) x.FechaGeneracion).Last()
        fcE.idEstado = bdCOASVD.Estados.EstadosFicheros.ComunicadoColegio

        ' Stores the ComunicadoColegio state through the shared bd context before the send begins.
        bd.SaveChanges()

        Dim bDEliminar = apCL.ContenedorCL.BarraBotones.Items _
               .Where(Function(mi) mi.Name = "btEliminar").First

        Dim btDesbloqueaDoc = apCL.ContenedorCL.BarraBotones.Items _
         .Where(Function(mi) mi.Name = "btDesbloqueaDoc").First

        ' These buttons are switched off directly, so they stay off until the button state is set
        ' again elsewhere.
        bDEliminar.IsEnabled = False
        btDesbloqueaDoc.IsEnabled = False
        btEnviar.IsEnabled = False
        ' Envios.Enviar receives the host window cast to dxwInicio. Polling starts only after this
        ' call returns.
        Envios.Enviar(CType(Window.GetWindow(Me), dxwInicio))
        IniciarTemporizador()

    End Sub
    '**************************************************************************************************+
    '*   Evento timer
    '*
    '*   
    '*************************************************************************************************+
    Private Sub dt_tick(sender As Object, e As EventArgs)
        Try


            ' Ticks and any other code holding Bloqueo run one at a time.
            SyncLock Bloqueo

                Dim ra = CType(apCL.DataContext, bdCOASVD.Documentos)
                ' A separate context reads the stored state, not the ra instance bound to the
                ' control.
                Using bd = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)

                    Dim doc = bd.Documentos.FirstOrDefault(Function(d) d.idDocumento = ra.idDocumento)

                    If Not doc Is Nothing Then

                        ' Reloads only on a difference, for example when the bound document has 4
                        ' and the stored one has 6.
                        If doc.idEstado <> ra.idEstado Then
                            ' Invoke with Send priority runs the reload synchronously on the
                            ' dispatcher.
                            disp.Invoke(AddressOf RecargaDocumento, System.Windows.Threading.DispatcherPriority.Send)
                        End If

                        ' If the document is no longer found, this check is skipped and the timer
                        ' keeps running.
                        If doc.idEstado <> bdCOASVD.Estados.EstadosDocumento.DocumentoEnEnvio AndAlso doc.idEstado <> bdCOASVD.Estados.EstadosDocumento.ComunicadoColegio Then
                            dt.Stop()
                        End If

                    End If
                End Using

            End SyncLock

        Catch ex As Exception

            ' The error is reported and shown once: the timer stops, and opening the document again
            ' while it is being sent, or sending it, starts it again.
            dt.Stop()
            ' The error goes to the common handler and then to the user.
            Comun.ErrorNoControladoApCL(apCL, ex)
            DXMessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try


    End Sub
    '**************************************************************************************************+
    '*   Recarga de documento
    '
    '*************************************************************************************************+
    Private Sub RecargaDocumento()
        apCL.RefrescaUC(True, False)
    End Sub
    '*************************************************************************************************+
    '*   Pulsar Eliminar firmas
    '*
    '*   
    '*************************************************************************************************+
    Private Sub EliminaFirmas_ItemClick(sender As Object, e As ItemClickEventArgs)

        Try
            Dim ra = CType(apCL.DataContext, bdCOASVD.Documentos)

            ' With no files there is nothing to reset, so the user sees this message through the
            ' Catch.
            If ra.FicherosColegiados.Count = 0 Then
                Throw New Exception("Aún no se ha firmado el documento")
            End If

            ' Takes the file with the highest NumeroFichero, and its signers are the ones reset below.
            Dim fichero = ra.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last
            ' Marks the file with state 47 and empties its signature block and both hashes.
            fichero.idEstado = 47
            fichero.BloqueFirma = Nothing
            fichero.HashFichBase1 = ""
            fichero.HashFichBase2 = ""

            ' The path is RutaDatos, then DOCUMENTOS_COLEGIADOS\, then NRL, an underscore, the
            ' number padded to three digits and .fir. For example, NumeroFichero 7 gives
            ' NRL_007.fir. The file is deleted only if it exists.
            Dim NombreFich = Comun.cap.RutaDatos + "DOCUMENTOS_COLEGIADOS\" + fichero.Documentos.NRL + "_" + fichero.NumeroFichero.ToString.PadLeft(3, "0"c) + ".fir"

            If File.Exists(NombreFich) Then
                File.Delete(NombreFich)
            End If

            ' State 2 is one of the states that enable save and signature clearing in
            ' HabilitaDeshabilitaBotones.
            ra.idEstado = 2

            For Each ff In fichero.Firmantes
                ff.HaFirmado = False
            Next

            ' One SaveChanges stores the file, document and signer changes together.
            bd.SaveChanges()

            ' Removes the first pending send entry for this file, matched on idFichero, if the
            ' list exists.
            If Not Envios.FicherosEnvios Is Nothing Then
                Dim fe = Envios.FicherosEnvios.Where(Function(x) x.idFichero = fichero.idFicheroColegiado)
                If fe.Count > 0 Then Envios.FicherosEnvios.Remove(fe.First)
            End If


            ' Clearing and reassigning ItemsSource makes the grid bind to ra.ArqInter again, so
            ' the hafirmado values are requested anew.
            gcFirmas.ItemsSource = Nothing
            gcArqInter.RefreshData()
            gcFirmas.ItemsSource = ra.ArqInter
            apCL.RefrescaUC(True, False)

        Catch ex As Exception

            Comun.ErrorNoControladoApCL(apCL, ex)
            DXMessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try

    End Sub

End Class
