' Shows and controls the reception of the files held in the FicherosARecibir collection. A
' one-second DispatcherTimer, started by EstableceDataContext, queues Refresca. Refresca copies
' each FicherosARecibir entry into FicherosPendientesRecepcion, the list the grid shows, keeps
' error, progress and state in step, and drops entries marked Limpiado from both lists. The
' toolbar buttons built when ApLineas raises Cargado pause, resume, cancel or clear those entries,
' and each tick sets which of them are enabled. Cancelling and opening a document both query bd,
' so ObtieneContexto must have run before either.
Imports tsWPF
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Public Class ucRecepcion
    Implements IApLineas

    ''' <summary>
    ''' Set by ObtieneContexto; CancelarRecepcion_ItemClick and ApLineas_Enlazar query it and fail
    ''' while it is still Nothing.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' The four buttons start as unattached instances so that dt_tick can set IsEnabled before
    ''' Cargado; ApLineas_Cargado replaces each one with the button it places on the toolbar.
    ''' </summary>
    Dim bIniciar As New DevExpress.Xpf.Bars.BarButtonItem
    Dim bDetener As New DevExpress.Xpf.Bars.BarButtonItem
    Dim bCancelar As New DevExpress.Xpf.Bars.BarButtonItem
    Dim bLimpiar As New DevExpress.Xpf.Bars.BarButtonItem

    ''' <summary>
    ''' Its being Nothing is the test EstableceDataContext uses to run the one-time setup.
    ''' </summary>
    Protected Friend dt As DispatcherTimer
    ''' <summary>
    ''' Dispatcher of the thread that ran the setup; dt_tick queues Refresca on it.
    ''' </summary>
    Friend disp As Dispatcher


    Public ReadOnly Property Titulo As String Implements IApLineas.Titulo
        Get
            Return "Recepción de documentos"
        End Get
    End Property
    ''' <summary>
    ''' Both arguments are ignored; only the first call binds the grid and starts the timer, later
    ''' calls do nothing, and setup errors go to a message box.
    ''' </summary>
    Public Sub EstableceDataContext(ByRef DataContext As Object, Optional BackGround As Boolean = False) Implements IApLineas.EstableceDataContext

        Try
            If dt Is Nothing Then
                ' The grid is bound to the copies, not to FicherosARecibir, so rows change only
                ' when Refresca carries values across.
                gc.ItemsSource = FicherosPendientesRecepcion
                disp = Dispatcher.CurrentDispatcher
                dt = New DispatcherTimer
                ' With 1000 ms, the list and the button states trail FicherosARecibir by about a
                ' second at most.
                dt.Interval = TimeSpan.FromMilliseconds(1000)
                AddHandler dt.Tick, AddressOf dt_tick
                dt.Start()
            End If
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error", Windows.MessageBoxButton.OK)
        End Try

    End Sub

    Public ReadOnly Property NombreTablaBase As String Implements IApLineas.NombreTablaBase
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Creating entries is refused, in line with Nuevos being False in ObtienePermisos.
    ''' </summary>
    Public Sub Nuevo() Implements IApLineas.Nuevo
        Throw New Exception("No se permiten Nuevos")
    End Sub
    ''' <summary>
    ''' WithEvents lets the Cargado and Enlazar handlers below attach to whatever instance
    ''' EstableceApLin assigns.
    ''' </summary>
    WithEvents ApLineas As ApLineas
    ''' <summary>
    ''' The grid's rows, keyed by idFichero and TipoFichero; only Refresca adds or removes entries.
    ''' </summary>
    Dim FicherosPendientesRecepcion As New List(Of FicheroRecepcion)
    ''' <summary>
    ''' Held by DetenerRecepcion_ItemClick while it changes entry states.
    ''' </summary>
    Dim bloqueo As New Object
    ''' <summary>
    ''' True while Refresca runs, so a call arriving meanwhile returns at once instead of walking
    ''' the lists a second time.
    ''' </summary>
    Dim Refrescando As Boolean
    Public Sub EstableceApLin(ApLin As ApLineas) Implements IApLineas.EstableceApLin
        ApLineas = ApLin
    End Sub

    ''' <summary>
    ''' Opens a context on the first database listed in dcn and keeps it in bd as well as returning
    ''' it.
    ''' </summary>
    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApLineas.ObtieneContexto
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function


    ''' <summary>
    ''' Only consulting is allowed: new, modify, delete and other actions are all turned off.
    ''' </summary>
    Public Function ObtienePermisos() As Permisos Implements IApLineas.ObtienePermisos
        Dim Permisos As New Permisos()
        Permisos.Consultar = True
        Permisos.Nuevos = False
        Permisos.Otros = False
        Permisos.Modificar = False
        Permisos.Eliminar = False
        Return Permisos
    End Function
    Private Sub dt_tick(sender As Object, e As EventArgs)
        ' Background priority makes Refresca wait behind pending input and rendering on the same
        ' thread.
        disp.BeginInvoke(New Action(AddressOf Refresca), DispatcherPriority.Background)
        ' Example: one paused entry and one RECIBIENDO entry enable Start but leave Stop and
        ' Cancel disabled, because Stop requires that nothing is paused.
        bIniciar.IsEnabled = FicherosARecibir.Any(Function(x) x.Pausado)
        bDetener.IsEnabled = Not bIniciar.IsEnabled AndAlso FicherosARecibir.Any(Function(x) x.Estado <> EstadoRecepcion.RECIBIDO)
        bCancelar.IsEnabled = bDetener.IsEnabled
    End Sub
    ''' <summary>
    ''' Syncs the grid copies with FicherosARecibir and removes cleared entries; the grid is told to
    ''' reread only when something was added, changed or removed.
    ''' </summary>
    Private Sub Refresca()

        If Not Refrescando Then
            Try
                Refrescando = True
                Dim actualiza As Boolean = False
                ' Keys of the form "idFichero-idFicheroSolicitado" are collected here and removed
                ' after the loop, because removing from FicherosARecibir inside its own For Each
                ' would break the enumeration.
                Dim lseliminar As New List(Of String)
                For Each fr In FicherosARecibir
                    ' Matching uses idFichero together with TipoFichero, so the same id with two
                    ' types gives two rows.
                    Dim frpr As List(Of FicheroRecepcion) = FicherosPendientesRecepcion.Where(Function(x) x.idFichero = fr.idFichero And x.TipoFichero = fr.TipoFichero).ToList
                    If frpr.Count = 0 Then
                        'Hay uno de reciente inclusión
                        actualiza = True
                        ' Copied field by field, so the row is a separate object; Pausado,
                        ' Limpiado, Reiniciar and Cancelar are not carried over.
                        FicherosPendientesRecepcion.Add(New FicheroRecepcion With {
                                                       .ClaseTrabajo = fr.ClaseTrabajo,
                                                       .DescripcionError = fr.DescripcionError,
                                                       .DescripcionTrabajo = fr.DescripcionTrabajo,
                                                       .Direccion = fr.Direccion,
                                                       .EsFicheroDeColegiado = fr.EsFicheroDeColegiado,
                                                       .Estado = fr.Estado,
                                                       .FicheroDestino = fr.FicheroDestino,
                                                       .FicheroOrigen = fr.FicheroOrigen,
                                                       .idFichero = fr.idFichero,
                                                       .idFicheroSolicitado = fr.idFicheroSolicitado,
                                                       .Municipio = fr.Municipio,
                                                       .NombreFichero = fr.NombreFichero,
                                                       .NRL = fr.NRL,
                                                       .Poblacion = fr.Poblacion,
                                                       .Progreso = fr.Progreso,
                                                       .TipoFichero = fr.TipoFichero,
                                                       .TipoDocumento = fr.TipoDocumento
                                                       })

                    Else
                        ' If there are duplicates, only the first match is used.
                        Dim Fichero = frpr.First
                        ' Limpiado is set on the copy by limpiarRecibidos_ItemClick and is picked
                        ' up here.
                        If Fichero.Limpiado Then lseliminar.Add(Fichero.idFichero.ToString & "-" & Fichero.idFicheroSolicitado.ToString)
                        ' Only these three values are refreshed on an existing row; the other
                        ' fields keep what was copied when the row was created.
                        If Fichero.DescripcionError <> fr.DescripcionError _
                            Or Fichero.Progreso <> fr.Progreso _
                            Or Fichero.Estado <> fr.Estado Then
                            'Hay un cambio
                            Fichero.DescripcionError = fr.DescripcionError
                            Fichero.Progreso = fr.Progreso
                            Fichero.Estado = fr.Estado
                            actualiza = True
                        End If
                    End If
                Next
                For Each Eliminar In lseliminar
                    actualiza = True
                    ' Example: the key "12-7" splits into idFichero 12 and idFicheroSolicitado 7.
                    Dim ideliminar As Integer = Integer.Parse(Eliminar.Split("-")(0))
                    Dim idsoli As Integer = Integer.Parse(Eliminar.Split("-")(1))

                    ' Removal matches on idFichero and idFicheroSolicitado; if First finds nothing
                    ' it throws, the Catch takes over, and any remaining keys are skipped for this
                    ' run.
                    FicherosARecibir.Remove(FicherosARecibir.First(Function(x) x.idFichero = ideliminar And x.idFicheroSolicitado = idsoli))
                    FicherosPendientesRecepcion.Remove(FicherosPendientesRecepcion.First(Function(x) x.idFichero = ideliminar And x.idFicheroSolicitado = idsoli))
                Next

                If actualiza Then
                    ' The empty Begin/End pair makes the grid reread its source.
                    gc.BeginDataUpdate()
                    gc.EndDataUpdate()
                End If
            Catch ex As Exception
                ' Errors reach only the debug output; the next tick tries again.
                Debug.WriteLine(ex.Message & " " & ex.StackTrace)
            End Try
            ' Reset after the Try so that a failed run does not block later ones.
            Refrescando = False
        End If
    End Sub

    Private Sub DetenerRecepcion_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            SyncLock bloqueo
                ' Only RECIBIENDO, ERROR_EN_LA_RECEPCION and PENDIENTE_RECEPCION entries are
                ' stopped; RECIBIDO and CANCELADO entries are left alone.
                Dim FicherosADetener = FicherosARecibir.Where(Function(x) x.Estado = EstadoRecepcion.RECIBIENDO Or x.Estado = EstadoRecepcion.ERROR_EN_LA_RECEPCION Or x.Estado = EstadoRecepcion.PENDIENTE_RECEPCION).ToList

                For Each FicheroDetener In FicherosADetener
                    ' After the signal, each entry is marked pending and paused, so the next tick
                    ' enables Start; the grid copy gets the new Estado only at the next Refresca.
                    FicheroDetener.Cancelar.Cancel()

                    FicheroDetener.Estado = EstadoRecepcion.PENDIENTE_RECEPCION
                    FicheroDetener.Pausado = True
                Next
                gc.RefreshData()
            End SyncLock
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error", Windows.MessageBoxButton.OK)
        End Try

    End Sub
    Public Function ObtieneRejilla() As tsGridControl Implements IApLineas.ObtieneRejilla
        Return gc
    End Function

    ''' <summary>
    ''' Adds the reception buttons to the toolbar; the final order of Bars(0) is Stop, Start, the
    ''' remaining existing links, Cancel, then Clear.
    ''' </summary>
    Private Sub ApLineas_Cargado() Handles ApLineas.Cargado
        ApLineas.ContenedorL.BarraBotones.Bars.RemoveAt(1)

        bDetener = New DevExpress.Xpf.Bars.BarButtonItem With {.Name = "btDetenerRecepcion", .Glyph = New BitmapImage(New Uri("pack://application:,,,/Resources/Symbols_Stop_32xLG.png")), .Hint = "Detiene las descargas pendientes"}
        ApLineas.ContenedorL.BarraBotones.Items.Add(bDetener)
        ' The link finds its button through BarItemName, so it must equal the button's Name.
        Dim il As New DevExpress.Xpf.Bars.BarButtonItemLink With {.Name = "ilDetenerRecepcion", .BarItemName = bDetener.Name}
        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Insert(0, il)
        AddHandler bDetener.ItemClick, AddressOf DetenerRecepcion_ItemClick

        bIniciar = New DevExpress.Xpf.Bars.BarButtonItem With {.Name = "btIniciarRecepcion", .Glyph = New BitmapImage(New Uri("pack://application:,,,/Resources/Symbols_Play_32xLG.png")), .Hint = "Inicia la recepción de documentos pendientes"}
        ApLineas.ContenedorL.BarraBotones.Items.Add(bIniciar)
        il = New DevExpress.Xpf.Bars.BarButtonItemLink With {.Name = "ilIniciarRecepcion", .BarItemName = bIniciar.Name}
        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Insert(1, il)
        AddHandler bIniciar.ItemClick, AddressOf IniciarRecepcion_ItemClick

        bCancelar = New DevExpress.Xpf.Bars.BarButtonItem With {.Name = "btCancelar", .Glyph = New BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/GrayScaleImages/Edit/Remove_16x16.png")), .Hint = "Cancela la/s descargas pendientes de los ficheros seleccionados"}
        ApLineas.ContenedorL.BarraBotones.Items.Add(bCancelar)
        Dim ilcancel = New DevExpress.Xpf.Bars.BarButtonItemLink With {.Name = "ilCancelar", .BarItemName = bCancelar.Name}
        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Add(ilcancel)
        AddHandler bCancelar.ItemClick, AddressOf CancelarRecepcion_ItemClick

        ' Removes the standard New and Refresh links; the timer already refreshes the list.
        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Remove(ApLineas.ContenedorL.ilNuevo)
        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Remove(ApLineas.ContenedorL.ilActualizar)

        bLimpiar = New DevExpress.Xpf.Bars.BarButtonItem With {.Name = "btlimpiar", .Glyph = New BitmapImage(New Uri("pack://application:,,,/Resources/limpiar.png")), .Hint = "Elimina de la lista los envíos finalizados"}
        ApLineas.ContenedorL.BarraBotones.Items.Add(bLimpiar)
        Dim illimpiar As New DevExpress.Xpf.Bars.BarButtonItemLink With {.Name = "illimpiar", .BarItemName = bLimpiar.Name}
        ApLineas.ContenedorL.BarraBotones.Bars(0).ItemLinks.Add(illimpiar)
        AddHandler bLimpiar.ItemClick, AddressOf limpiarRecibidos_ItemClick

    End Sub

    ''' <summary>
    ''' Marks received rows not yet cleared and calls Refresca at once, so they leave both lists
    ''' without waiting for a tick.
    ''' </summary>
    Private Sub limpiarRecibidos_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        For Each elto In FicherosPendientesRecepcion.Where(Function(x) x.Estado = EstadoRecepcion.RECIBIDO And Not x.Limpiado)
            elto.Limpiado = True
        Next
        Refresca()

    End Sub

    ''' <summary>
    ''' Matches the idFichero key that CancelarRecepcion_ItemClick passes to
    ''' ElementosSeleccionados.GetIsSelected.
    ''' </summary>
    Public Function ObtieneCampoIndice() As String Implements IApLineas.ObtieneCampoIndice
        Return "idFichero"
    End Function

    ''' <summary>
    ''' Clears Pausado on every paused entry and sets it back to PENDIENTE_RECEPCION; no lock is
    ''' taken and nothing else is started here.
    ''' </summary>
    Private Sub IniciarRecepcion_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim Ficheros = From f In FicherosARecibir
            Where f.Pausado
        For Each Fichero In Ficheros
            Fichero.Pausado = False
            Fichero.Estado = EstadoRecepcion.PENDIENTE_RECEPCION
        Next
    End Sub

    Private Sub CancelarRecepcion_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            Dim lsRecepcion As List(Of FicheroRecepcion)
            ' In selection mode, cancels the FicherosARecibir entries whose idFichero is checked;
            ' otherwise it cancels only the grid's current row, which is a copy from
            ' FicherosPendientesRecepcion.
            If ApLineas.ContenedorL.btSeleccionar.IsChecked Then
                'Recorremos la lista para ver los ficheros en proceso
                lsRecepcion = FicherosARecibir.Where(Function(f) ApLineas.ElementosSeleccionados.GetIsSelected(f.idFichero)).ToList
                If lsRecepcion.Count = 0 Then Throw New Exception("Marque primero los ficheros que quiere cancelar (Columna Seleccionar)")
            Else
                lsRecepcion = New List(Of FicheroRecepcion)
                ' With no current row, Nothing is added, the lookup below throws, and the error is
                ' shown.
                lsRecepcion.Add(gc.CurrentItem)
            End If
            For Each Fichero In lsRecepcion
                ' First throws when no requested-file row has this idFicheroSolicitado.
                Dim ficherocolsol = bd.FicherosColegioSolicitados.First(Function(x) x.idFicheroSolicitado = Fichero.idFicheroSolicitado)
                ' A file that already has a download date is kept; the user is told, and the loop
                ' moves on to the next file.
                If Not ficherocolsol.FechaDescarga.HasValue Then
                    Fichero.Estado = EstadoRecepcion.CANCELADO
                    ficherocolsol.FechaCancelacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                    ' Saving once per file keeps the cancellations already saved if a later file
                    ' fails.
                    bd.SaveChanges()
                    Fichero.Estado = EstadoRecepcion.CANCELADO
                    Fichero.Reiniciar = True
                    Fichero.Cancelar.Cancel()
                Else
                    DevExpress.Xpf.Core.DXMessageBox.Show("El fichero " & ficherocolsol.FicherosColegio.NombreFichero & " no puede ser cancelado porque ya se descargó")
                End If
            Next
            gc.RefreshData()
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Opens the editor for the row's document, found by NRL; the kind of editor and how it opens
    ''' depend on the document type.
    ''' </summary>
    Private Sub ApLineas_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles ApLineas.Enlazar
        Dim Fichero = CType(Celda.RowData.Row, FicheroRecepcion)
        ' First throws when no document has this NRL.
        Dim Documento = bd.Documentos.First(Function(x) x.NRL = Fichero.NRL)
        ' The host window must be a dxwInicio; its grupodoc holds the editors opened through
        ' AbrirUcCL.
        Dim wp As dxwInicio = Window.GetWindow(Me)
        If Not Documento.TiposDocumentos Is Nothing Then
            Select Case Documento.TiposDocumentos.Clase
                Case bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.ALEGACIÓN,
                     bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.RECURSO
                    Dim ucCfo As New ucDocumentoCFO(Documento.idTrabajo, Nothing, Documento.idDocumento)
                    AbrirApEnPestaña(ucCfo, Documento.idDocumento, True)
                Case Else
                    ' Codes are compared in lower case, so "Solicitud de Registro" matches the
                    ' first case.
                    Select Case Documento.TiposDocumentos.Codigo.ToLower
                        Case "solicitud de registro"
                            Dim UCDoc As New ucSolRegistro(Documento.idTrabajo) With {.apclTR = Nothing}
                            ApCabLin.AbrirUcCL(UCDoc, wp.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, Nothing, ApLineas.dsc, ApLineas.OtrosParametros, Documento.idDocumento, True, Nothing, New tsWPF.ApCabLin.Diseño(AddressOf Diseño), New tsWPF.ApCabLin.ErrorNoControlado(AddressOf ErrorNoControladoApCL))
                        Case "comun.encargo prof."
                            Dim ucdoc As New ucComEncargo(Documento.idTrabajo)
                            tsWPF.ApCabLin.AbrirUcCL(ucdoc, wp.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, Nothing, ApLineas.dsc, ApLineas.OtrosParametros, Documento.idDocumento, True, Nothing, New tsWPF.ApCabLin.Diseño(AddressOf Diseño), New tsWPF.ApCabLin.ErrorNoControlado(AddressOf ErrorNoControladoApCL))
                        Case "ad.guma"
                            Dim ucdoc As New ucDocumentoDesglosado(Documento.idTrabajo, Nothing, Documento.idDocumento)
                            AbrirApEnPestaña(ucdoc, "", True)
                        Case Else
                            tsWPF.ApCabLin.AbrirUcCL(New ucDocumento(Documento.idTrabajo, Nothing), wp.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, Nothing, ApLineas.dsc, ApLineas.OtrosParametros, Documento.idDocumento, True, Nothing, New tsWPF.ApCabLin.Diseño(AddressOf Diseño), New tsWPF.ApCabLin.ErrorNoControlado(AddressOf ErrorNoControladoApCL))
                    End Select
            End Select
        Else
            ' Without a type record, the same codes are matched against DescripcionTipoDocumento
            ' instead.
            Select Case Documento.DescripcionTipoDocumento.ToLower
                Case "solicitud de registro"
                    Dim UCDoc As New ucSolRegistro(Documento.idTrabajo) With {.apclTR = Nothing}
                    ApCabLin.AbrirUcCL(UCDoc, wp.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, Nothing, ApLineas.dsc, ApLineas.OtrosParametros, Documento.idDocumento, True, Nothing, New tsWPF.ApCabLin.Diseño(AddressOf Diseño), New tsWPF.ApCabLin.ErrorNoControlado(AddressOf ErrorNoControladoApCL))
                Case "comun.encargo prof."
                    Dim ucdoc As New ucComEncargo(Documento.idTrabajo)
                    tsWPF.ApCabLin.AbrirUcCL(ucdoc, wp.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, Nothing, ApLineas.dsc, ApLineas.OtrosParametros, Documento.idDocumento, True, Nothing, New tsWPF.ApCabLin.Diseño(AddressOf Diseño), New tsWPF.ApCabLin.ErrorNoControlado(AddressOf ErrorNoControladoApCL))
                Case "ad.guma"
                    Dim ucdoc As New ucDocumentoDesglosado(Documento.idTrabajo, Nothing, Documento.idDocumento)
                    AbrirApEnPestaña(ucdoc, Documento.idDocumento, True)
                Case Else
                    tsWPF.ApCabLin.AbrirUcCL(New ucDocumento(Documento.idTrabajo, Nothing), wp.grupodoc, Nothing, ApLineas.dcfg, ApLineas.dcn, Nothing, ApLineas.dsc, ApLineas.OtrosParametros, Documento.idDocumento, True, Nothing, New tsWPF.ApCabLin.Diseño(AddressOf Diseño), New tsWPF.ApCabLin.ErrorNoControlado(AddressOf ErrorNoControladoApCL))
            End Select
        End If

    End Sub
End Class
