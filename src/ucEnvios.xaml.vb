' Shows the current file sends in a grid and lets the user stop, start, cancel and clear them from
' toolbar buttons. A 500 ms timer queues a refresh that copies state from the live list
' FicherosEnvios into the grid's own list FicherosEnviosPendientes, then sets which buttons are
' enabled from the live list. The stop and cancel handlers change send state and cancellation
' tokens under the shared lock bloqueo. The start and cancel handlers and the row-open handler
' query bd, which is only assigned in ObtieneContexto, so that call must have run before them.
' Clearing only flags grid entries; the next refresh removes them from both lists.
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports bdCOASVD
Imports bdCOASVD.Estados
Imports bdLocalVD
Imports DevExpress.Xpf.Bars
Imports DevExpress.Utils
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsl5.Datos
Imports tsWPF

Public Class ucEnvios
    Implements IApLineas

    ''' <summary>
    ''' Database context shared by the start, cancel and row-open handlers; only ObtieneContexto
    ''' assigns it.
    ''' </summary>
    Private bd As COASVDEntities

    ''' <summary>
    ''' These placeholder buttons are replaced in ApLineas_Cargado; timer ticks that run before then
    ''' set IsEnabled on these unattached instances rather than on null.
    ''' </summary>
    Dim bIniciar As New BarButtonItem
    Dim bDetener As New BarButtonItem
    Dim bCancelar As New BarButtonItem
    Dim bLimpiar As New BarButtonItem

    ''' <summary>
    ''' Timer created in EstableceDataContext; disp is the dispatcher that the queued refresh runs
    ''' on.
    ''' </summary>
    Protected Friend dt As System.Windows.Threading.DispatcherTimer
    Friend disp As System.Windows.Threading.Dispatcher

#Region "Interfaz IApLineas"

    Private WithEvents ApLineas As ApLineas

    Public ReadOnly Property Titulo As String Implements IApLineas.Titulo
        Get
            Return "Envios"
        End Get
    End Property

    ''' <summary>
    ''' DataContext and BackGround are not used. The grid is bound to the copy list, not to
    ''' FicherosEnvios, so the grid only changes when RefrescaFicherosEnvios syncs it.
    ''' </summary>
    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional BackGround As Boolean = False) Implements IApLineas.EstableceDataContext

        Try
            gc.ItemsSource = FicherosEnviosPendientes
            ' CurrentDispatcher belongs to the calling thread, so refreshes queued through disp
            ' run on the thread that called this method.
            disp = System.Windows.Threading.Dispatcher.CurrentDispatcher
            dt = New System.Windows.Threading.DispatcherTimer()
            dt.Interval = TimeSpan.FromMilliseconds(500)
            AddHandler dt.Tick, AddressOf dt_tick
            dt.Start()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Public ReadOnly Property NombreTablaBase As String Implements IApLineas.NombreTablaBase
        Get
            Return ""
        End Get
    End Property

    Public Sub Nuevo() Implements IApLineas.Nuevo
        ' Matches ObtienePermisos, which reports Nuevos as False.
        Throw New Exception("No se permiten Nuevos")
    End Sub

    Public Sub EstableceApLin(ApLin As ApLineas) Implements IApLineas.EstableceApLin
        ApLineas = ApLin

    End Sub

    Public Function ObtieneContexto(dcn As DatosConexionCliente) As ObjectContext Implements IApLineas.ObtieneContexto
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    ''' <summary>
    ''' Only Consultar is granted; sends are changed through the custom toolbar buttons, not through
    ''' the standard edit actions.
    ''' </summary>
    Public Function ObtienePermisos() As Permisos Implements IApLineas.ObtienePermisos
        Return New Permisos With {
            .Consultar = True,
            .Nuevos = False,
            .Otros = False,
            .Modificar = False,
            .Eliminar = False
        }

    End Function


#End Region


    ''' <summary>
    ''' The refresh is only queued at Background priority, but the button states are read from
    ''' FicherosEnvios directly, so they follow the live list even before the queued refresh runs.
    ''' Example: one file that is Pendiente and Pausado enables Start and Cancel; Stop stays
    ''' disabled unless some file is Enviando or in Error without being paused.
    ''' </summary>
    Private Sub dt_tick(sender As Object, e As EventArgs)
        Try
            disp.BeginInvoke(New Action(AddressOf RefrescaFicherosEnvios), System.Windows.Threading.DispatcherPriority.Background)

            bIniciar.IsEnabled = FicherosEnvios.Any(Function(x) x.Estado = EstadoEnvio.Confirmacion_Pendiente Or x.Pausado)
            bDetener.IsEnabled = FicherosEnvios.Any(Function(x) x.Estado = EstadoEnvio.Enviando Or (x.Estado = EstadoEnvio.Error And Not x.Pausado))
            bCancelar.IsEnabled = FicherosEnvios.Any(Function(x) x.Estado = EstadoEnvio.Enviando Or x.Pausado)


        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Each file that is sending, in error or pending has its token cancelled and goes back to
    ''' Pendiente with Pausado set, so on the next tick Start becomes enabled for it. ToList takes a
    ''' snapshot, so changing Estado inside the loop does not disturb the query.
    ''' </summary>
    Private Sub DetenerEnvios_ItemClick(sender As Object, e As ItemClickEventArgs)
        Try
            SyncLock bloqueo
                Dim FichPtes = FicherosEnvios.Where(Function(x) x.Estado = EstadoEnvio.Enviando Or x.Estado = EstadoEnvio.Error Or x.Estado = EstadoEnvio.Pendiente).ToList
                For Each ft In FichPtes
                    ft.Cancelar.Cancel()
                    ft.Estado = EstadoEnvio.Pendiente
                    ft.Pausado = True
                Next


                ' Redraws the current rows; the copy list still takes the new states on the next
                ' refresh.
                gc.RefreshData()
            End SyncLock
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error", MessageBoxButton.OK)
        End Try
    End Sub

    Public Function ObtieneRejilla() As tsGridControl Implements IApLineas.ObtieneRejilla
        Return gc
    End Function

    ''' <summary>
    ''' Rebuilds the toolbar for this view: the second bar is emptied and the first keeps only the
    ''' selection and invert links, compared case-insensitively. Stop is inserted at index 0 and
    ''' Start at 1, while Cancel and Clear are appended. Example: [ilSeleccionar, ilInvertir]
    ''' becomes [Stop, Start, ilSeleccionar, ilInvertir, Cancel, Clear].
    ''' </summary>
    Private Sub ApLineas_Cargado() Handles ApLineas.Cargado
        Dim b As BarItemLinkBase
        Dim bil, bilIniciar, bilCancelar, bilLimpiar As BarButtonItemLink

        ApLineas.ContenedorL.BarraBotones.Bars(1).ItemLinks.Clear()

        Dim countLinks = ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Count
        ' Walking backwards keeps the indices not yet visited valid while links are removed.
        For i = countLinks - 1 To 0 Step -1
            b = ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks(i)

            If b.Name.ToLower <> "ilseleccionar" And b.Name.ToLower <> "ilinvertir" Then
                ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Remove(b)
            End If
        Next

        bDetener = New BarButtonItem With {.Name = "btDetenerEnvios"}
        bDetener.Glyph = New BitmapImage(New Uri("pack://application:,,,/Resources/Symbols_Stop_32xLG.png"))
        bDetener.Hint = "Detiene los envíos actuales"

        ApLineas.ContenedorL.BarraBotones.Items.Add(bDetener)

        bil = New BarButtonItemLink() With {.Name = "ilDetenerEnvios"}
        ' The link finds its item by name, so the item must be in BarraBotones.Items under exactly
        ' this Name.
        bil.BarItemName = bDetener.Name

        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Insert(0, bil)

        AddHandler bDetener.ItemClick, AddressOf DetenerEnvios_ItemClick

        bIniciar = New BarButtonItem With {.Name = "btIniciarEnvios"}
        bIniciar.Glyph = New BitmapImage(New Uri("pack://application:,,,/Resources/Symbols_Play_32xLG.png"))
        bIniciar.Hint = "Inicia los envíos pendientes"

        ApLineas.ContenedorL.BarraBotones.Items.Add(bIniciar)

        bilIniciar = New BarButtonItemLink() With {.Name = "ilIniciarEnvios"}
        bilIniciar.BarItemName = bIniciar.Name

        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Insert(1, bilIniciar)

        AddHandler bIniciar.ItemClick, AddressOf IniciarEnvios_ItemClick

        bCancelar = New BarButtonItem With {.Name = "btCancelar"}
        bCancelar.Glyph = New BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/GrayScaleImages/Edit/Remove_16x16.png"))

        bCancelar.Hint = "Cancela el/los envíos seleccionado/s"

        ApLineas.ContenedorL.BarraBotones.Items.Add(bCancelar)

        bilCancelar = New BarButtonItemLink() With {.Name = "ilCancelar"}
        bilCancelar.BarItemName = bCancelar.Name

        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Add(bilCancelar)

        AddHandler bCancelar.ItemClick, AddressOf CancelarEnvios_ItemClick

        bLimpiar = New BarButtonItem With {.Name = "btlimpiar"}
        bLimpiar.Glyph = New BitmapImage(New Uri("pack://application:,,,/Resources/limpiar.png"))

        bLimpiar.Hint = "Elimina de la lista los envíos finalizados"

        ApLineas.ContenedorL.BarraBotones.Items.Add(bLimpiar)

        bilLimpiar = New BarButtonItemLink() With {.Name = "illimpiar"}
        bilLimpiar.BarItemName = bLimpiar.Name

        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Add(bilLimpiar)

        AddHandler bLimpiar.ItemClick, AddressOf limpiarEnvios_ItemClick


    End Sub

    ''' <summary>
    ''' The cancel handler looks up selected rows by this same idFichero value.
    ''' </summary>
    Public Function ObtieneCampoIndice() As String Implements IApLineas.ObtieneCampoIndice
        Return "idFichero"
    End Function

    ''' <summary>
    ''' Re-checks every file waiting for confirmation against the database, asks once whether to
    ''' resend the ones that pass, and then always starts the pending sends.
    ''' </summary>
    Private Sub IniciarEnvios_ItemClick(sender As Object, e As ItemClickEventArgs)
        Dim doc As bdCOASVD.Documentos

        Dim FicherosComprobar = FicherosEnvios.Where(Function(f) f.Estado = EstadoEnvio.Confirmacion_Pendiente).ToList
        Dim pdtesComprobar As New List(Of FicheroEnvio)

        For Each fce In FicherosComprobar
            doc = bd.Documentos.FirstOrDefault(Function(x) x.NRL = fce.NRL)
            ' A file whose NRL matches no document is left waiting.
            If doc Is Nothing Then Continue For


            ' Codes are lower-cased so the match ignores their casing in the database; the AndAlso
            ' stops TiposDocumentos from being read when idTipoDocumento is Nothing.
            If Not doc.Trabajos.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso (x.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or x.TiposDocumentos.Codigo.ToLower = "solicitud de registro")) Then Continue For 'Si no es procesable saltamos al siguiente

            ' Any document of those two types in the same work whose idEstado is outside the
            ' listed values blocks this file.
            If doc.Trabajos.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso (x.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or x.TiposDocumentos.Codigo.ToLower = "solicitud de registro") AndAlso Not (x.idEstado = 10 Or x.idEstado = 11 Or x.idEstado = 9 Or x.idEstado = 12 Or x.idEstado = 1 Or x.idEstado = 7)) Then Continue For 'Si está bloqueado por un documento posterior saltamos al siguiente
            Try
                ' Used as a check: if it returns, the file is eligible; if it throws, the file is
                ' silently skipped and stays Confirmacion_Pendiente.
                CompruebaListoEnvio(bd, doc)
                pdtesComprobar.Add(fce)
            Catch
                'Ignoramos de momento
            End Try
        Next

        If pdtesComprobar.Any() Then
            If DXMessageBox.Show("Existen " & pdtesComprobar.Count.ToString & " pendientes de confirmación de envío. ¿Desea enviarlos todos ahora?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                For Each ft In pdtesComprobar
                    Dim d = bd.Documentos.First(Function(x) x.NRL = ft.NRL)
                    d.idEstado = EstadosDocumentos.NuevoEnvio
                    ' Ordering by NumeroFichero and taking Last selects the highest-numbered file;
                    ' Last throws if the document has none.
                    d.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last.idEstado = EstadosFicherosColegiados.PendienteEnvio
                    ft.Estado = EstadoEnvio.Pendiente
                    ' Saving inside the loop keeps the files already processed if a later one
                    ' fails.
                    bd.SaveChanges()
                Next
            End If
        End If


        ' Runs even when nothing qualified or the user answered No, so paused and pending sends
        ' still start.
        EnviarFicherosPendientes(True)
    End Sub

    ''' <summary>
    ''' In selection mode it acts on all checked rows; otherwise only on the focused row.
    ''' </summary>
    Private Sub CancelarEnvios_ItemClick(sender As Object, e As ItemClickEventArgs)
        Try

            SyncLock bloqueo
                Dim doc As bdCOASVD.Documentos

                Dim FichCancelar As List(Of FicheroEnvio)

                If ApLineas.ContenedorL.btSeleccionar.IsChecked Then
                    FichCancelar = FicherosEnvios.Where(Function(f) ApLineas.ElementosSeleccionados.GetIsSelected(f.idFichero)).ToList
                Else
                    ' With no focused row the cast gives Nothing, reading idFichero throws, and
                    ' the Catch shows the message.
                    FichCancelar = FicherosEnvios.Where(Function(f) f.idFichero = DirectCast(gc.CurrentItem, FicheroEnvio).idFichero).ToList
                End If

                If FichCancelar.Count = 0 Then Throw New Exception("Marque primero los ficheros que quiere cancelar (Columna Seleccionar)")

                For Each ft In FichCancelar
                    ' Files that are Enviando are skipped; Stop must turn them into Pendiente
                    ' first.
                    If ft.Estado = EstadoEnvio.Finalizado Or ft.Estado = EstadoEnvio.Pendiente Or ft.Estado = EstadoEnvio.Error Then

                        doc = bd.Documentos.FirstOrDefault(Function(x) x.NRL = ft.NRL)
                        'Cancelamos el envio
                        If doc IsNot Nothing Then
                            doc.idEstado = EstadosDocumentos.NuevoEnvio
                            ' Marks the document's highest-numbered file as cancelled and reopens
                            ' the document for a new send.
                            doc.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last.idEstado = EstadosFicherosColegiados.RegistroCancelado
                            bd.SaveChanges()
                        End If
                        ' Going back to Confirmacion_Pendiente makes Start check this file again
                        ' before resending it.
                        ft.Estado = EstadoEnvio.Confirmacion_Pendiente
                        ft.Reiniciar = True
                        ft.Cancelar.Cancel()
                    End If
                Next

                gc.RefreshData()
            End SyncLock
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error", MessageBoxButton.OK)

        End Try
    End Sub


    ''' <summary>
    ''' Opens the document behind the clicked row, found by its NRL; First throws if no document
    ''' matches. The editor is chosen first by type class, then by the lower-cased type code, with a
    ''' generic document editor as the fallback. Defecto is not used.
    ''' </summary>
    Private Sub ApLineas_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles ApLineas.Enlazar
        Dim doc As bdCOASVD.Documentos
        Dim idDocumento As Integer
        Dim dx As dxwInicio

        Dim NRL = DirectCast(Celda.RowData.Row, FicheroEnvio).NRL

        doc = bd.Documentos.First(Function(x) x.NRL = NRL)
        idDocumento = doc.idDocumento

        dx = System.Windows.Window.GetWindow(Me)

        Select Case doc.TiposDocumentos.Clase
            Case TiposDocumentos.ClaseTipoDocumentoEnum.DocumentoCFO, TiposDocumentos.ClaseTipoDocumentoEnum.DocumentoCFO_P
                Dim uccfo As ucDocumentoCFO
                uccfo = New ucDocumentoCFO(doc.idTrabajo, Nothing, doc.idDocumento)

                AbrirApEnPestaña(uccfo, doc.idDocumento, True)

            Case Else
                Select Case doc.TiposDocumentos.Codigo.ToLower

                    Case "comun.encargo prof."
                        Dim ucEncProf As New ucComEncargo(doc.idTrabajo)
                        ucEncProf.apclTR = Nothing

                        ' The filter key is built from the work id, e.g. idTrabajo 42 gives
                        ' "Trabajos.42".
                        ApCabLin.AbrirUcCL(ucEncProf, dx.grupodoc, {"Trabajos." & doc.idTrabajo.ToString}, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros,
                                               idDocumento, True, Nothing, New ApCabLin.Diseño(AddressOf Diseño), New ApCabLin.ErrorNoControlado(AddressOf ErrorNoControladoApCL))

                    Case "solicitud de registro"
                        Dim ucSolReg As New ucSolRegistro(doc.idTrabajo)
                        ucSolReg.apclTR = Nothing

                        ApCabLin.AbrirUcCL(ucSolReg, dx.grupodoc, {"Trabajos." & doc.idTrabajo.ToString}, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros,
                                               idDocumento, True, Nothing, New ApCabLin.Diseño(AddressOf Diseño), New ApCabLin.ErrorNoControlado(AddressOf ErrorNoControladoApCL))

                    Case "ad.guma"
                        Dim ucDesglosado As ucDocumentoDesglosado
                        ucDesglosado = New ucDocumentoDesglosado(doc.idTrabajo, Nothing, doc.idDocumento)

                        AbrirApEnPestaña(ucDesglosado, doc.idDocumento, True)

                    Case Else
                        Dim ucDoc As New ucDocumento(doc.idTrabajo, Nothing)

                        ApCabLin.AbrirUcCL(ucDoc, dx.grupodoc, {"Trabajos." & doc.idTrabajo.ToString}, ApLineas.dcfg, ApLineas.dcn, 0, ApLineas.dsc, ApLineas.OtrosParametros,
                                               idDocumento, True, Nothing, New ApCabLin.Diseño(AddressOf Diseño), New ApCabLin.ErrorNoControlado(AddressOf ErrorNoControladoApCL))
                End Select
        End Select

    End Sub

#Region "Cargar envios"
    ''' <summary>
    ''' Holds separate FicheroEnvio objects for the grid, matched to the live list by idFichero;
    ''' bloqueo is the lock taken by stop and cancel.
    ''' </summary>
    Private FicherosEnviosPendientes As New List(Of FicheroEnvio)
    Private bloqueo As New Object
    Private Refrescando As Boolean


    ''' <summary>
    ''' Refreshes the grid's copy from FicherosEnvios. Refrescando skips a call that arrives while
    ''' another is still running, because each timer tick queues one more call. The flag is cleared
    ''' after the Try, so an exception does not leave refreshing off for good.
    ''' </summary>
    Private Sub RefrescaFicherosEnvios()
        Dim FichView As List(Of FicheroEnvio)
        Dim Actualiza As Boolean

        If Not Refrescando Then
            Try
                Refrescando = True
                Dim rlEliminar As New List(Of Integer)

                ' A live entry with no copy gets a new copy. An existing copy is either queued for
                ' removal when Limpiado is set or has its error, progress and state synced when
                ' any of them differs.
                For Each fe In FicherosEnvios
                    FichView = FicherosEnviosPendientes.Where(Function(f) f.idFichero = fe.idFichero).ToList
                    If FichView.Count = 0 Then
                        Actualiza = True

                        ' Only these fields are copied, so Pausado, Reiniciar and the cancellation
                        ' token stay on the live entry alone.
                        FicherosEnviosPendientes.Add(New FicheroEnvio With {
                                                     .ClaseTrabajo = fe.ClaseTrabajo,
                                                     .DescripcionError = fe.DescripcionError,
                                                     .Direccion = fe.Direccion,
                                                     .Estado = fe.Estado,
                                                     .idFichero = fe.idFichero,
                                                     .Municipio = fe.Municipio,
                                                     .NombreFicheroBaseEnvio = fe.NombreFicheroBaseEnvio,
                                                     .NRL = fe.NRL,
                                                     .Poblacion = fe.Poblacion,
                                                     .Progreso = fe.Progreso,
                                                     .TipoDocumento = fe.TipoDocumento,
                                                     .CodigoTipoDocumento = fe.CodigoTipoDocumento})
                        Continue For
                    End If

                    Dim feView = FichView.First
                    If feView.Limpiado Then
                        rlEliminar.Add(feView.idFichero)
                        Actualiza = True
                    ElseIf feView.DescripcionError <> fe.DescripcionError Or feView.Progreso <> fe.Progreso Or feView.Estado <> fe.Estado Then
                        feView.DescripcionError = fe.DescripcionError
                        feView.Progreso = fe.Progreso
                        feView.Estado = fe.Estado
                        Actualiza = True
                    End If
                Next

                ' Removal happens after the loop because removing from FicherosEnvios while it is
                ' being enumerated would break the For Each.
                For Each rl In rlEliminar
                    FicherosEnvios.Remove(FicherosEnvios.First(Function(x) x.idFichero = rl))
                    FicherosEnviosPendientes.Remove(FicherosEnviosPendientes.First(Function(x) x.idFichero = rl))
                Next

                ' One Begin/End pair makes the grid reload once per refresh, and only when
                ' something changed.
                If Actualiza Then
                    gc.BeginDataUpdate()
                    gc.EndDataUpdate()
                End If
            Catch ex As Exception
                Debug.WriteLine(ex.Message)
            End Try
            Refrescando = False
        End If
    End Sub

    ''' <summary>
    ''' Only flags finished entries that are not yet flagged; the next refresh removes them from
    ''' both lists.
    ''' </summary>
    Private Sub limpiarEnvios_ItemClick(sender As Object, e As ItemClickEventArgs)
        For Each f In FicherosEnviosPendientes.Where(Function(x) x.Estado = EstadoEnvio.Finalizado And Not x.Limpiado)
            f.Limpiado = True
        Next
    End Sub

#End Region

End Class
