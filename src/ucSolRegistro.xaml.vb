' Edits one registration-request document of a job inside the ApCabLin header/lines framework,
' which calls into this control through the IApCabLin members and raises the events handled here.
' EstableceApCabLin must run first, since every handler reads apCL. ObtieneContexto must run
' before ObtieneDataContext and EstableceOrigenDatosAuxiliares, because they query through bd.
' Cargado adds the PDF, unlock-signatures and send buttons, and EstadoCambiado enables or disables
' them by document state. Signing saves, regenerates the PDF and signs; sending marks the newest
' file, queues it, then a one-second DispatcherTimer polls a separate connection and reloads the
' screen whenever the stored state changes.
Imports tsWPF
Imports System.Drawing.Imaging
Imports System.IO
Imports PKICOAS
Imports bdCOASVD
Imports tsl5
Imports tsl5.Extensiones
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports System.Windows.Threading

Partial Public Class ucSolRegistro
  Implements IApCabLin

  ''' <summary>
  ''' Parent framework instance; when set, DespuesGuardar flags it for refresh after each save.
  ''' Nothing in this control assigns it.
  ''' </summary>
  Friend apclTR As ApCabLin

  ''' <summary>
  ''' Context created in ObtieneContexto and returned to the framework; all lookups, the replication
  ''' in DespuesGuardar and the grids' entities go through this same instance.
  ''' </summary>
  Private bd As COASVDEntities

  ''' <summary>
  ''' WithEvents so the Handles clauses below bind to the framework's events; assigned in
  ''' EstableceApCabLin.
  ''' </summary>
  Private WithEvents apCL As ApCabLin

  ''' <summary>
  ''' Job id from the constructor; ObtieneDataContext loads the Trabajos row with it, and First
  ''' throws when it does not exist (the error is shown there).
  ''' </summary>
  Friend idTr As Integer
  Private Shared Progreso As Double


  ''' <summary>
  ''' Polling timer, created lazily once in IniciarTemporizador and stopped by dt_tick when the
  ''' document leaves the sending states.
  ''' </summary>
  Protected Friend dt As DispatcherTimer
  ''' <summary>
  ''' Dispatcher captured in IniciarTemporizador; dt_tick uses it to run RecargaDocumento.
  ''' </summary>
  Friend disp As Dispatcher

  ''' <summary>
  ''' Texto del firmante actual
  ''' </summary>
  Private FirmanteActual As String

  'Botón enviar para poder deshabilitarlo en el momento de envío
  Private btEnviar As New DevExpress.Xpf.Bars.BarButtonItem

  ''' <summary>
  ''' Lock object so the body of one timer tick does not overlap another.
  ''' </summary>
  Private Bloqueo As New Object


#Region "Funciones Propias"
  ''' <summary>
  ''' Constructor con el id del trabajo. Se usa para poder nuevo sin padre
  ''' </summary>
  ''' <param name="idTrabajo">Id del trabajo</param>
  ''' <remarks>La clase que lo llama deberá validar que sólo se puede usar desde un trabajo</remarks>
  Public Sub New(idTrabajo As Integer)
    ' Only the job id is stored here; the context and apCL arrive later through ObtieneContexto
    ' and EstableceApCabLin.
    idTr = idTrabajo
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' Si hay algún fichero enviado, no permite eliminarlo
  ''' </summary>
  Private Sub apCL_AntesEliminar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable) Handles apCL.AntesEliminar
    ' The screen entity may hold unsaved edits, so the check reads the stored files through a
    ' separate connection that is disposed at the end.
    Dim solR As Documentos = apCL.DataContext
    Using bdE = bdCOASVD.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
      ' First requires the document to exist in the database already; the exception is not caught
      ' in this handler.
      Dim sr As Documentos = (From x As Documentos In bdE.Documentos Where x.idDocumento = solR.idDocumento).First
      ' A single file with a send date blocks deletion; files never sent do not.
      If sr.FicherosColegiados.Any(Function(y) y.FechaEnvio.HasValue = True) Then
        Cancelar = True
        DXMessageBox.Show("No se puede eliminar una solicitud ya enviada al Colegio Ejemplo", "Atención")
      End If
    End Using
  End Sub

  ''' <summary>
  ''' 1.- Comprueba los datos obligatorios.
  ''' 2.- Si se han introducido sociedades para que actuen como arquitectos,
  '''     asigna la sociedad a cada arquitecto
  ''' </summary>
  Private Sub apCL_AntesGuardar(sender As Object,
                                e As DevExpress.Xpf.Bars.ItemClickEventArgs,
                                ByRef Cancelar As Boolean,
                                ByRef MensajesError As Hashtable) Handles apCL.AntesGuardar
    ' Any exception in the checks, such as a society NIF with no matching Sociedades row in the
    ' First below, cancels the save and shows its message.
    Try
      Dim solR As Documentos = DirectCast(apCL.DataContext, Documentos)

      'Paso 1: Asigna las sociedades introducidas a los arquitectos ------------------
      For Each arq As ArqInter In solR.ArqInter
        ' A blank temporary NIF means the society was removed: only the society links are cleared,
        ' the ArqInter row itself is kept.
        If arq.NIFSdadTmp.NothingAVacio.Trim = "" Then
          'Si se ha borrado tiene que mantener el id arq inter creado
          arq.idSdad = Nothing
          ' Both society ids are cleared so no stale link survives the save.
          arq.idSociedad = Nothing
        Else
          'Asigna la sociedad introducida en la tabla temporal
          arq.idSdad = (From x As Sociedades In bd.Sociedades
                        Where x.NIF = arq.NIFSdadTmp).First.idSociedad
        End If
      Next
      '--------------------------------------------------------------------------------

      Dim nError As Integer = 0
      'Si no hay arquitecto interviniente
      If solR.ArqInter.Count = 0 Then
        ' The error table is created only on the first error, so with no errors the caller's
        ' reference is left untouched; keys are "1", "2", ... in the order found.
        If nError = 0 Then MensajesError = New Hashtable
        nError += 1
        MensajesError.Add(nError.ToString, "No hay definido ningún Arquitecto interviniente.")
      Else
        'Debe aparecer el colegiado
        ' The architect whose NIF is Comun.NIFColegiado must be one of the ArqInter rows.
        If Not solR.ArqInter.Any(Function(x) x.Colegiados.NIF = Comun.NIFColegiado) Then
          If nError = 0 Then MensajesError = New Hashtable
          nError += 1
          ' Loads the required colegiado only to build the message; First throws if
          ' Comun.idColegiado has no row, which the Catch turns into a cancelled save.
          Dim col As Colegiados = (From x As Colegiados In bd.Colegiados Where x.idColegiado = Comun.idColegiado).First
          MensajesError.Add(nError.ToString, "Es obligatorio que el arquitecto " & col.Apellidos & ", " & col.Nombre & " participe en el trabajo")
        End If


        ' The loop does not stop at the first zero share, so every offender is listed; for example
        ' two architects at 0 plus a missing colegiado give keys 1, 2 and 3.
        For Each ai In solR.ArqInter
          If ai.PorcentajeFUNICA = 0 Then
            If nError = 0 Then MensajesError = New Hashtable
            nError += 1
            MensajesError.Add(nError.ToString, "Es obligatorio que el arquitecto " & ai.Colegiados.Apellidos & ", " & ai.Colegiados.Nombre & " tenga un porcentaje de participación en el trabajo")
          End If
          ' The text copy of the share is written for every row, including those that just failed.
          ai.PorcentajeIntervencion = ai.PorcentajeFUNICA.ToString
        Next
      End If

      ' Refreshed on each save from the document type; a missing type raises an exception that
      ' cancels the save.
      solR.DescripcionTipoDocumento = solR.TiposDocumentos.Descripcion

      ' The save is cancelled exactly when at least one message was added.
      Cancelar = nError > 0

    Catch ex As Exception
      Cancelar = True
      MsgBox(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Añade los botones propios a la barra de herramientas
  ''' </summary>
  Private Sub apCL_Cargado() Handles apCL.Cargado
    Try
      ' The framework's New link is removed from the first bar, matching ObtienePermisos, which
      ' denies new records.
      apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Remove(apCL.ContenedorCL.ilNuevo)

      'Añade el botón generar PDF y la acción a la barra de herramientas
      Dim btGenerarPDF = New DevExpress.Xpf.Bars.BarButtonItem
      With btGenerarPDF
        .Name = "btGenerarPDF"
        .Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/Images/Export/ExportToPDF_16x16.png"))
        .Hint = "Generar PDF de la Solicitud de Registro"
        ' The item goes into the manager's Items collection; the link inserted below is what
        ' places it on the bar.
        apCL.ContenedorCL.BarraBotones.Items.Add(btGenerarPDF)
      End With

      Dim ilGenerarPDF = New DevExpress.Xpf.Bars.BarButtonItemLink
      With ilGenerarPDF
        .Name = "ilGenerarPDF"
        ' The link refers to the item by name, so Name must stay unique;
        ' HabilitaDeshabilitaBotones also finds buttons by this Name.
        .BarItemName = btGenerarPDF.Name
        ' Inserting at Count - 3 places the link ahead of the last three existing links. Count
        ' grows after each insert, so with 8 links the three new buttons go to positions 5, 6 and
        ' 7 in the order they are added.
        apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Insert(apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Count - 3, ilGenerarPDF)
      End With

      ' The handler is attached in code because the button is created in code.
      AddHandler btGenerarPDF.ItemClick, AddressOf SolRegistro_ItemClick

      'Añade el botón eliminar firmas y la acción a la barra de herramientas
      Dim btDesbloqueaDoc = New DevExpress.Xpf.Bars.BarButtonItem
      With btDesbloqueaDoc
        .Name = "btDesbloqueaDoc"

        Dim ms As New System.IO.MemoryStream
        My.Resources.remove_signature_icon.Save(ms, ImageFormat.Png)
        ' The icon comes from the application's own resource through a pack URI.
        .Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Resources/remove-signature-icon.png"))
        .Hint = "Elimina Firmas (Desbloquea Solicitud de Registro ya firmada (elimina firmas)"
        apCL.ContenedorCL.BarraBotones.Items.Add(btDesbloqueaDoc)
      End With

      Dim ilDesbloqueaDoc = New DevExpress.Xpf.Bars.BarButtonItemLink
      With ilDesbloqueaDoc
        .Name = "ilDesbloqueaDoc"
        .BarItemName = btDesbloqueaDoc.Name
        apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Insert(apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Count - 3, ilDesbloqueaDoc)
      End With

      AddHandler btDesbloqueaDoc.ItemClick, AddressOf EliminaFirmas_ItemClick

      'Añade el botón Enviar y la acción a la barra de herramientas
      With btEnviar
        ' btEnviar is a field rather than a local so HabilitaDeshabilitaBotones and
        ' btEnviar_ItemClick can enable or disable it; ObtieneDataContext also gives it the
        ' document as DataContext.
        .Name = "btEnviar"
        .Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/Images/Miscellaneous/Publish_16x16.png"))
        .Hint = "Enviar Solicitud de Registro al Colegio Ejemplo"
        apCL.ContenedorCL.BarraBotones.Items.Add(btEnviar)
      End With
      Dim ilEnviar = New DevExpress.Xpf.Bars.BarButtonItemLink
      With ilEnviar
        .Name = "ilEnviar"
        .BarItemName = btEnviar.Name
        apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Insert(apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Count - 3, ilEnviar)
      End With

      AddHandler btEnviar.ItemClick, AddressOf btEnviar_ItemClick

    Catch ex As Exception
      ' An error here stops adding the remaining buttons; HabilitaDeshabilitaBotones then fails
      ' its First lookups for the missing ones.
      DXMessageBox.Show(ex.Message, "Error")
    End Try
  End Sub

  ''' <summary>
  ''' Si han cambiado los arquitectos, los replica junto con colaboradores y propiedades
  ''' en el resto de documentos del trabajo
  ''' </summary>
  Private Sub apCL_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, Cancelar As Boolean) Handles apCL.DespuesGuardar
    Try

      ' Asks the parent view to reload so it shows the saved document.
      If Not apclTR Is Nothing Then apclTR.Refrescar = True
      Dim solR As Documentos = DirectCast(apCL.DataContext, Documentos)
      Dim idsArq As String = ""

      ' The architect set is fingerprinted as ids each followed by "|", in ascending order. For
      ' example, ids 12 and 7 give "7|12|". Shares and societies are not part of it, so changing
      ' only those does not replicate.
      For Each arq As ArqInter In solR.ArqInter.OrderBy(Function(x) x.idColegiado)
        idsArq &= arq.idColegiado.ToString & "|"
      Next

      ' The deletes and saves of every target document run in one transaction.
      Using ts As New Transactions.TransactionScope
        ' Targets are the job's other documents that have a type, are not registration requests
        ' (matched on the lower-cased code) and are in states 2, 3, 4, 6, 10 or 11. ToList takes a
        ' snapshot before the context is changed inside the loop.
        For Each sr As Documentos In solR.Trabajos.Documentos.Where(Function(x) x.idTipoDocumento.HasValue AndAlso
                                                                      x.TiposDocumentos.Codigo.ToLower <> "solicitud de registro" AndAlso
                                                                      (x.idEstado = 2 Or
                                                                       x.idEstado = 10 Or
                                                                       x.idEstado = 11 Or
                                                                       x.idEstado = 3 Or
                                                                       x.idEstado = 4 Or
                                                                       x.idEstado = 6)).ToList
          ' The same sorted fingerprint is built for the target, so two documents with the same
          ' architects in a different order still match.
          Dim idsArq2 As String = ""
          For Each arq As ArqInter In sr.ArqInter.OrderBy(Function(x) x.idColegiado)
            idsArq2 &= arq.idColegiado.ToString & "|"
          Next
          If idsArq <> idsArq2 Then
            'Actualiza los arquitectos
            bd.ExecuteStoreCommand("DELETE FROM ArqInter WHERE idDocumento={0}", sr.idDocumento)
            bd.ExecuteStoreCommand("DELETE FROM Propiedades WHERE idDocumento={0}", sr.idDocumento)
            ' Only unsent files of the target are removed; files with a send date are kept.
            bd.ExecuteStoreCommand("DELETE FROM FicherosColegiados WHERE idDocumento={0} and FechaEnvio is null", sr.idDocumento)

            ' Architects are copied from the screen document with their society, intervention type
            ' and share; the temporary NIF fields are not copied.
            For Each a In solR.ArqInter
              Dim arqInterNuevo As New ArqInter
              arqInterNuevo.idColegiado = a.idColegiado
              arqInterNuevo.idDocumento = sr.idDocumento
              arqInterNuevo.idSdad = a.idSdad
              arqInterNuevo.idTipoIntervencion = a.idTipoIntervencion
              arqInterNuevo.PorcentajeFUNICA = a.PorcentajeFUNICA
              arqInterNuevo.TipoIntervencionHP = a.TipoIntervencionHP
              bd.ArqInter.AddObject(arqInterNuevo)
            Next

            ' Collaborators of the screen document are added to the target.
            For Each col In solR.Colaboradores
              Dim colaboradorNuevo As New Colaboradores
              colaboradorNuevo.DescripcionTrabajo = col.DescripcionTrabajo
              colaboradorNuevo.idDocumento = sr.idDocumento
              colaboradorNuevo.idEntidad = col.idEntidad
              bd.Colaboradores.AddObject(colaboradorNuevo)
            Next

            'Actualiza las propiedades
            For Each p In solR.Propiedades
              Dim PropiedadesNuevo As New Propiedades
              PropiedadesNuevo.idEntidad = p.idEntidad
              PropiedadesNuevo.Participacion = p.Participacion
              PropiedadesNuevo.idDocumento = sr.idDocumento
              bd.Propiedades.AddObject(PropiedadesNuevo)
            Next

            ' Saves each target document on its own. A failure stops the remaining documents and
            ' the transaction is not completed, so none of them keeps its changes, but the main save
            ' has already completed.
            bd.SaveChanges()

          End If

        Next
        ' Reached only if every target saved without an exception; otherwise leaving the Using
        ' rolls all targets back.
        ts.Complete()
      End Using

    Catch ex As Exception
      ' Replication errors are only shown; the document's own save is not undone.
      DXMessageBox.Show(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Evento de enlace controles
  ''' </summary>
  Private Sub apCL_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles apCL.Enlazar
    ' Cell links are told apart by the lower-cased field name. The first three columns carry
    ' FicherosColegiados rows and the last two carry FicherosColegio rows.
    Select Case Celda.Column.FieldName.ToLower
      Case "verdocumento"
        Dim FcPI As FicherosColegiados = Celda.RowData.Row
        ' The second argument tells AbreFicheroColegiado whether to open the attached
        ' documentation (True) or the document itself (False).
        Call Comun.AbreFicheroColegiado(FcPI, False)
      Case "verdocumentacionadjunta"
        Dim FcPI As FicherosColegiados = Celda.RowData.Row
        Call Comun.AbreFicheroColegiado(FcPI, True)
      Case "veracusederecibo"
        Dim FcPI As FicherosColegiados = Celda.RowData.Row
        Call Comun.AbreAcuseRecibo(FcPI)
      Case "nombrefichero", "guardarunacopia"
        Dim fc As FicherosColegio = Celda.RowData.Row
        ' Both columns share this code; guardar is True only for the save-a-copy column.
        Dim guardar As Boolean = Celda.Column.FieldName.ToLower = "guardarunacopia"
        ' Only these two file codes are handled; a file with any other code does nothing.
        Select Case fc.Enumeraciones.Codigo
          Case "TFCOAS.DOCVIS"
            Call Comun.AbreFicheroColegio(fc.idFicheroColegio, guardar)
          Case "TFCOAS.NV"
            Call Comun.AbreNotaVisado(bd, fc.idFicheroColegio, guardar)
        End Select

    End Select
  End Sub


  Private Sub apCL_EstadoCambiado(EstadoAnterior As EstadosCablin, EstadoNuevo As EstadosCablin) Handles apCL.EstadoCambiado
    Try
      Dim sr = DirectCast(apCL.DataContext, Documentos)
      Select Case EstadoNuevo
        Case EstadosCablin.Nuevo
          'Para que coloque correctamente la fecha de creación del trabajo
          sr.idEstado = 2
          sr.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
          Call HabilitaDeshabilitaBotones(sr)
        Case EstadosCablin.Consultando
          Call HabilitaDeshabilitaBotones(sr)
          ' Files are ordered by generation date, so Last is the newest one.
          Dim frComun = (From x As FicherosColegiados In sr.FicherosColegiados Order By x.FechaGeneracion)
          If frComun.Count > 0 Then
            ' When the in-memory send queue exists, its entry for the newest file decides;
            ' otherwise the stored file state ComunicadoColegio does.
            If Envios.FicherosEnvios IsNot Nothing Then
              Dim LfrComun = (From f As FicheroEnvio In Envios.FicherosEnvios Where f.idFichero = frComun.Last.idFicheroColegiado)
              If LfrComun.Count > 0 AndAlso
                 (LfrComun.First.Estado = bdCOASVD.Estados.EstadoEnvio.EnvEnProceso Or
                  LfrComun.First.Estado = bdCOASVD.Estados.EstadoEnvio.EnvReintener Or
                  LfrComun.First.Estado = bdCOASVD.Estados.EstadoEnvio.EnvFinalizado Or
                  LfrComun.First.Estado = bdCOASVD.Estados.EstadoEnvio.EnvReintener) Then
                ' Restarts polling so a document reopened during a send keeps following its state.
                Call IniciarTemporizador()
              End If
            Else
              If frComun.Last.idEstado.Value = Estados.EstadosFicheros.ComunicadoColegio Then
                Call IniciarTemporizador()
              End If
            End If
          End If
      End Select

    Catch ex As Exception
      ' Errors from the button lookup, rethrown by HabilitaDeshabilitaBotones, end up here.
      DXMessageBox.Show(ex.Message, "Error")
    End Try

  End Sub

#End Region

#Region "Funciones de la Interfaz ApCabLin"
  Public ReadOnly Property Titulo As String Implements IApCabLin.Titulo
    Get
      Return "Solicitud de Registro"
    End Get
  End Property

  ''' <summary>
  ''' Nombre del campo índice base
  ''' </summary>
  Public ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
    Get
      ' Key property of Documentos, the entity that ObtieneDataContext loads and builds.
      Return "idDocumento"
    End Get
  End Property

  ''' <summary>
  ''' Nombre de la tabla base
  ''' </summary>
  Public ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
    Get
      Return "Documentos"
    End Get
  End Property
  ''' <summary>
  ''' Establece el ApCabLin vacío creado en la interfaz para poder trabajar con los eventos y métodos desde su interior
  ''' </summary>
  Public Sub EstableceApCabLin(ApCabLin As ApCabLin) Implements IApCabLin.EstableceApCabLin
    ' All handlers in this control read apCL, so this must be called before any event is raised.
    apCL = ApCabLin
  End Sub

  ''' <summary>
  ''' Obtiene el context que se va a usar en el apcablin
  ''' </summary>
  ''' <returns>ObjectContext</returns>
  Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
    ' The context uses the first database in the connection data; the same instance is kept in bd
    ' and returned, so this control and the caller work on the same tracked entities.
    bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
    Return bd
  End Function

  ''' <summary>
  ''' Establece los permisos
  ''' </summary>
  ''' <returns>Estructura de permisos</returns>
  Public Function ObtienePermisos() As Permisos Implements IApCabLin.ObtienePermisos
    Dim Pm As New Permisos
    With Pm
      .Consultar = True
      .Eliminar = True
      .Modificar = True
      .Otros = True
      ' New records are refused, matching the removal of the New link in apCL_Cargado.
      .Nuevos = False
    End With
    Return Pm
  End Function

  Private Sub tvArqInter_InitNewRow(sender As Object, e As InitNewRowEventArgs) Handles tvArqInter.InitNewRow
    ' New architect rows start at share 0, which AntesGuardar rejects until a share is entered.
    gcArqInter.SetCellValue(e.RowHandle, "PorcentajeFUNICA", 0)
  End Sub

  Private Sub tvPropiedades_InitNewRow(sender As Object, e As InitNewRowEventArgs) Handles tvPropiedades.InitNewRow
    ' New property-owner rows start with participation 0.
    gcPromotores.SetCellValue(e.RowHandle, "Participacion", 0)
  End Sub

  ''' <summary>
  ''' En el caso de que necesitásemos modificar el título de la pestaña
  ''' </summary>
  Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
    Dim solT As Documentos = apCL.DataContext
    ' The tab shows the job description, so the document must have its Trabajos loaded.
    Return solT.Trabajos.DescripcionTrabajo
  End Function

#End Region

  Private Sub SolRegistro_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
    ' Passing True makes the generator ask whether to open the PDF.
    Call GeneraSolRegistro(True)
  End Sub

  ''' <summary>
  ''' Re-entry guard: a second click while signing returns at once; Finally resets it even on errors
  ''' and early exits.
  ''' </summary>
  Dim Firmando As Boolean

  Private Sub Firmar_Click(sender As Object, e As RoutedEventArgs)
    If Firmando Then Exit Sub
    Firmando = True
    Try
      Dim solR As Documentos = apCL.DataContext
      Dim sr As Documentos = apCL.DataContext
      ' Guardar returns True when nothing was saved; the method then stops before signing, and
      ' Finally still clears the guard.
      If apCL.Guardar(Nothing, Nothing, True, False) Then Exit Sub

      EnlacePKI.GenerarRegistroFicheroAFirmar(solR, bd)
      'Verifica que el fichero no esté firmado
      Dim RutaFichero = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & sr.idDocumento.ToString & ".pdf"
      'puedeFirmar es true porque al volver a presionar en firmar, hay que generar de nuevo la solicitud de registro
      'Para así poder actualizar los hashes
      Dim puedeFirmar = Not File.Exists(RutaFichero)
      ' The PDF is regenerated only when no file named after the id exists and the file with the
      ' highest id has an empty first hash, which EliminaFirmas_ItemClick sets. Last needs at
      ' least one file; otherwise the exception is shown below.
      If puedeFirmar And (sr.FicherosColegiados.OrderBy(Function(x) x.idFicheroColegiado).Last.HashFichBase1 = "") Then
        'Genera la solicitud de registro
        Call GeneraSolRegistro(False)
      End If

      ' The signer is the ArqInter focused in gcFirmas; with no focused row, reading Colegiados
      ' throws and the message below shows it.
      Call EnlacePKI.CompruebaNTLyNRL(bd, sr, DirectCast(gcFirmas.GetFocusedRow(), ArqInter).Colegiados.NIF)

      ' Signs with the focused architect's NIF once the NTL and NRL check has passed.
      Call EnlacePKI.FirmarClick(bd, apCL, solR, DirectCast(gcFirmas.GetFocusedRow(), ArqInter).Colegiados.NIF, "")

    Catch ex As Exception
      DXMessageBox.Show(ex.Message, "Error")
    Finally
      Firmando = False
    End Try

  End Sub

  ''' <summary>
  ''' Habilita y deshabilita los controles en función del estado del colegiado
  ''' </summary>
  Private Sub HabilitaDeshabilitaBotones(sr As Documentos, Optional FuerzaDeshabilitar As Boolean = False)
    ' Buttons are found by Name; First throws if any is missing, for example before apCL_Cargado
    ' has added them.
    Try
      Dim btGuardar As DevExpress.Xpf.Bars.BarItem = (From mi As DevExpress.Xpf.Bars.BarItem In apCL.ContenedorCL.BarraBotones.Items Where mi.Name = "btGuardar").First
      Dim btEliminar As DevExpress.Xpf.Bars.BarItem = (From mi As DevExpress.Xpf.Bars.BarItem In apCL.ContenedorCL.BarraBotones.Items Where mi.Name = "btEliminar").First
      Dim btGenerarPDF As DevExpress.Xpf.Bars.BarItem = (From mi As DevExpress.Xpf.Bars.BarItem In apCL.ContenedorCL.BarraBotones.Items Where mi.Name = "btGenerarPDF").First
      Dim btDesbloqueaDoc As DevExpress.Xpf.Bars.BarItem = (From mi As DevExpress.Xpf.Bars.BarItem In apCL.ContenedorCL.BarraBotones.Items Where mi.Name = "btDesbloqueaDoc").First


      ' Forced mode disables all five buttons and makes the form read-only whatever the state.
      If FuerzaDeshabilitar Then
        btGuardar.IsEnabled = False
        btGenerarPDF.IsEnabled = False
        btDesbloqueaDoc.IsEnabled = False
        btEliminar.IsEnabled = False
        btEnviar.IsEnabled = False

        Call apCL.EstableceSoloLectura()
      Else
        ' In the states handled below, the delete button keeps its current enabled state; only the
        ' Else branch and forced mode change it.
        Select Case apCL.Estado
          Case EstadosCablin.Consultando
            Select Case sr.idEstado
              Case 2 'Estado Guardado
                btGuardar.IsEnabled = True
                btGenerarPDF.IsEnabled = True
                btDesbloqueaDoc.IsEnabled = False
                btEnviar.IsEnabled = False
              Case 3 'Ya ha sido firmado al menos por uno
                btGuardar.IsEnabled = False
                btGenerarPDF.IsEnabled = False
                btDesbloqueaDoc.IsEnabled = True
                btEnviar.IsEnabled = False

                Call apCL.EstableceSoloLectura()
              Case 4 'Ha sido firmado por el último
                btGuardar.IsEnabled = False
                btGenerarPDF.IsEnabled = False
                btDesbloqueaDoc.IsEnabled = True
                btEnviar.IsEnabled = True

                Call apCL.EstableceSoloLectura()
              Case Else
                btGuardar.IsEnabled = False
                btGenerarPDF.IsEnabled = False
                btDesbloqueaDoc.IsEnabled = False
                btEliminar.IsEnabled = False
                btEnviar.IsEnabled = False

                ' Any other document state locks every button and the form.
                Call apCL.EstableceSoloLectura()
            End Select
          ' A new document can be saved and printed to PDF, but it cannot be unlocked or sent yet.
          Case EstadosCablin.Nuevo
            btGuardar.IsEnabled = True
            btGenerarPDF.IsEnabled = True
            btDesbloqueaDoc.IsEnabled = False
            btEnviar.IsEnabled = False
        End Select
      End If

      'Deshabilita si se ha enviado el recibo del colegio
      'ya que sólo se puede modificar si el colegio devuelve el trabajo para que se modifique
      Dim tieneQueSerDeshabilitado As Boolean = If(btEliminar.IsEnabled, sr.FicherosColegiados.Where(Function(x) (x.idEstado = Estados.EstadosFicheros.Enviado)).Count > 0, False)
      ' Checked only while delete is enabled: any file in Enviado state disables delete and send.
      ' For example, state 4 enables send, but one sent file turns it off again.
      If tieneQueSerDeshabilitado Then
        btEliminar.IsEnabled = False
        btEnviar.IsEnabled = False
      End If


    Catch ex As Exception
      ' The exception is wrapped and rethrown so the caller's handler shows the message.
      Throw New Exception(ex.Message, ex)
    End Try
  End Sub

  Private Sub gcFirmas_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs)
    ' Only reads are served; writes to the unbound column are ignored.
    If e.IsGetData Then
      Select Case e.Column.FieldName.ToLower
        Case "hafirmado"
          Dim sr As Documentos = apCL.DataContext
          ' No document, or states 10 and 11, show every signature as not signed.
          If Not sr Is Nothing AndAlso
            Not sr.idEstado = 10 AndAlso
            Not sr.idEstado = 11 Then
            ' Signatures are read from the file with the highest NumeroFichero.
            Dim nfc = (From f In sr.FicherosColegiados Order By f.NumeroFichero)
            If nfc.Count > 0 Then
              ' The row's idColegiado is cast to Integer and matched against the signers of that
              ' file; no match shows not signed.
              Dim firmantes = (From f As Firmantes In nfc.Last.Firmantes Where f.idColegiado = DirectCast(e.GetListSourceFieldValue("idColegiado"), Integer))
              If firmantes.Count > 0 Then
                e.Value = firmantes.First.HaFirmado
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


  Public Sub IniciarTemporizador()
    ' Captured on each call from the calling thread; the callers are UI handlers, so this is the
    ' control's dispatcher.
    disp = Dispatcher.CurrentDispatcher
    ' The timer and its Tick handler are created once, so repeated calls never attach a second
    ' handler.
    If dt Is Nothing Then
      dt = New DispatcherTimer()
      ' Polls the database once per second.
      dt.Interval = TimeSpan.FromMilliseconds(1000)
      AddHandler dt.Tick, AddressOf dt_tick
    End If
    ' Starting is skipped when the timer is already running.
    If Not dt.IsEnabled Then dt.Start()
  End Sub

  Private Sub btEnviar_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
    ' Guardar returning False means the save went through; the Else branch logs that nothing was
    ' sent.
    If Not apCL.Guardar(Nothing, Nothing, False, False) Then

      Dim sr As Documentos = apCL.DataContext
      'Localiza el último documento que genera la solicitud de registro y lo pasa a 61
      Dim UltFicherColegiado = (From x In sr.FicherosColegiados Order By x.FechaGeneracion).Last
      UltFicherColegiado.idEstado = Estados.EstadosFicheros.ComunicadoColegio

      ' A second save stores the new file state before the send starts.
      apCL.Guardar(Nothing, Nothing, False, False)

      'Deshabilita los botones de eliminación y edición
      Dim btEliminar As DevExpress.Xpf.Bars.BarItem = (From mi As DevExpress.Xpf.Bars.BarItem In apCL.ContenedorCL.BarraBotones.Items Where mi.Name = "btEliminar").First
      Dim btDesbloqueaDoc As DevExpress.Xpf.Bars.BarItem = (From mi As DevExpress.Xpf.Bars.BarItem In apCL.ContenedorCL.BarraBotones.Items Where mi.Name = "btDesbloqueaDoc").First

      ' Delete, unlock and send are disabled at once so the document cannot change while it is
      ' being sent.
      btEliminar.IsEnabled = False
      btDesbloqueaDoc.IsEnabled = False

      btEnviar.IsEnabled = False

      ' The hosting window must be a dxwInicio for the cast and the send call.
      Dim MiVentana As dxwInicio = Window.GetWindow(Me)
      Envios.Enviar(MiVentana)
      ' Polling starts after queuing so the screen follows the send as it progresses.
      IniciarTemporizador()
    Else
      ' The failed attempt is appended to Enviar.log under the data path.
      Comun.Anadelogtxt("EnviarClick. No enviado al no guardar", Comun.cap.RutaDatos & "Enviar.log")
    End If

  End Sub

  ''' <summary>
  ''' Usado para refrescar y dejar los datos en su estado actual, ya que se usa cuando se envía un documento
  ''' </summary>
  Private Sub dt_tick(sender As Object, e As EventArgs)
    SyncLock Bloqueo
      Dim srPantalla = DirectCast(apCL.DataContext, Documentos)
      ' Each tick opens a separate connection so it reads the stored state rather than the entity
      ' tracked in bd.
      Using bdT = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
        Dim encontrado = (From d In bdT.Documentos Where d.idDocumento = srPantalla.idDocumento).First

        ' When the stored state differs from the screen, the control is reloaded through the
        ' captured dispatcher at Send priority.
        If encontrado.idEstado <> srPantalla.idEstado Then
          disp.Invoke(New Action(AddressOf RecargaDocumento), DispatcherPriority.Send)
        End If
        ' Polling stops once the stored state is neither DocumentoEnEnvio nor ComunicadoColegio,
        ' so the tick that sees a finished send both reloads and stops.
        If encontrado.idEstado <> Estados.EstadosDocumento.DocumentoEnEnvio And encontrado.idEstado <> Estados.EstadosDocumento.ComunicadoColegio Then
          dt.Stop()
        End If
      End Using
    End SyncLock
  End Sub

  Private Sub RecargaDocumento()
    ' Reloads the control's data through the framework.
    apCL.RefrescaUC(True, False)
  End Sub

  Private Sub EliminaFirmas_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
    Dim sr As Documentos = apCL.DataContext
    ' Works on the file with the highest NumeroFichero.
    Dim fc = sr.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last
    ' The newest file goes back to state 47, loses its signature block and both hashes. The empty
    ' first hash is what lets Firmar_Click regenerate the PDF.
    fc.idEstado = 47
    fc.BloqueFirma = Nothing
    fc.HashFichBase1 = ""
    fc.HashFichBase2 = ""
    ' The signature file is named like the PDF but with a .fir extension, for example NRL_007.fir
    ' for file 7.
    Dim NombreFileFir As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & fc.Documentos.NRL & "_" & fc.NumeroFichero.ToString.PadLeft(3, "0"c) & ".fir"
    If File.Exists(NombreFileFir) Then File.Delete(NombreFileFir)

    'Actualiza el estado del trabajo a "Falta de firma colegiada"
    sr.idEstado = 2
    'Elimina los estados de los firmantes
    For Each f In fc.Firmantes
      ' Every signer of that file is marked as not signed, so the grid shows no signatures.
      f.HaFirmado = False
    Next

    ' The reset is saved before the in-memory send queue is touched.
    apCL.Guardar(Nothing, Nothing, False, True)
    If Not Envios.FicherosEnvios Is Nothing Then
      Dim LfrComun = (From f As FicheroEnvio In Envios.FicherosEnvios Where f.idFichero = fc.idFicheroColegiado)
      ' Removing the file's entry keeps EstadoCambiado from restarting polling on the old entry.
      If LfrComun.Count > 0 Then Envios.FicherosEnvios.Remove(LfrComun.First)
    End If
    ' Clearing and resetting ItemsSource makes gcFirmas recompute its unbound HaFirmado column
    ' from the reset signers.
    gcFirmas.ItemsSource = Nothing
    gcArqInter.RefreshData()
    gcFirmas.ItemsSource = sr.ArqInter
  End Sub

  Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares
    Dim EntidadesTodas As IQueryable(Of Entidades) = From e In bd.Entidades

    ' Enumeration lists are picked by group code; the same aprobación list also feeds the
    ' Presentado para combo.
    Dim TiposIntervencion As List(Of Enumeraciones) = (From t In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "TI").ToList
    Dim TiposAprobacion As List(Of Enumeraciones) = (From t In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "TAP").ToList
    Dim AcuerdoDe As List(Of Enumeraciones) = (From t In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "AD").ToList

    cbTipoAprobacion.ItemsSource = TiposAprobacion
    cbAcuerdoDe.ItemsSource = AcuerdoDe
    cbPresentadoPara.ItemsSource = TiposAprobacion

    ' Usual promoters are entities owning property in any document where the current colegiado
    ' intervenes.
    Dim PromotoresHabituales As List(Of Entidades) = (From x In bd.Entidades Where x.Propiedades.Any(Function(y) y.Documentos.ArqInter.Any(Function(z) z.idColegiado = Comun.idColegiado))).ToList

    Dim PromotoresAlta As List(Of Entidades) = (From x In bd.Entidades Where x.idColegiadoAlta = Comun.idColegiado AndAlso
                                                                                   x.EsPromotor).ToList
    ' Both lists are merged, entities sharing a CIF are reduced to the first one, and the result
    ' is sorted by business name; for example, a promoter in both lists with the same CIF appears
    ' once.
    cbPropiedades.ItemsSource = PromotoresHabituales.Union(PromotoresAlta).GroupBy(Function(x) x.CIF).Select(Function(x) x.FirstOrDefault).OrderBy(Function(x) x.RazonSocial).ToList

    Dim TiposDomicilio As List(Of Enumeraciones) = (From t In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "TD").ToList
    cbTipoDomicilio.ItemsSource = TiposDomicilio

  End Sub

  Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
    Dim sr As Documentos = Nothing

    Try
      ' The job's group decides the visible tabs: G2 hides the G5 tab, G5 hides the G2 tab, and
      ' any other group hides both.
      Dim grt As Trabajos = (From t In bd.Trabajos Where t.idTrabajo = idTr).First
      Select Case grt.GruposTrabajo.Codigo
        Case "G2"
          tiG5.Visibility = Visibility.Collapsed
        Case "G5"
          tiG2.Visibility = Visibility.Collapsed
        Case Else
          tiG2.Visibility = Visibility.Collapsed
          tiG5.Visibility = Visibility.Collapsed
      End Select

      ' With no key, a new document is built for the job with empty payment references, no NRL and
      ' the SOLICITUD DE REGISTRO type of the job's group; First throws if that type is not
      ' configured.
      If ValorCampoIndice Is Nothing Then
        sr = New Documentos
        sr.ReferenciaPagoAnticipadoAsignada = ""
        sr.ReferenciaPagoAnticipado = ""
        sr.idTrabajo = grt.idTrabajo
        sr.Trabajos = grt
        sr.idTipoDocumento = (From td In bd.TiposDocumentos Where td.Codigo = "SOLICITUD DE REGISTRO" And td.idGrupoTrabajo = grt.idGrupoTrabajo).First.idTipoDocumento
        sr.NRL = Nothing
        sr.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
      Else
        Dim idDocumento As Integer = CInt(ValorCampoIndice)
        sr = (From r In bd.Documentos Where r.idDocumento = idDocumento).First
        ' A document in state 4 with no files is put back to state 2 in memory; the change is
        ' stored on the next save.
        If sr.FicherosColegiados.Any = False AndAlso
           sr.idEstado = 4 Then
          sr.idEstado = 2
        End If
      End If

      Dim OtrasFases = From e In bd.Enumeraciones Where e.GruposEnumeraciones.Grupo = "DOF" And e.ValorAlfabetico1 = sr.Trabajos.GruposTrabajo.Codigo

      ' Several panels bind to the job because location, approval and entity fields live on
      ' Trabajos, not on the document.
      apCL.DataContext = sr
      tbEstado.DataContext = sr
      btEnviar.DataContext = sr
      lgLocalizacion.DataContext = sr.Trabajos
      lgDatosIdentificativos.DataContext = sr.Trabajos
      cbAcuerdoDe.DataContext = sr.Trabajos
      cbTipoAprobacion.DataContext = sr.Trabajos
      deFechaAprobacion.DataContext = sr.Trabajos
      cbPresentadoPara.DataContext = sr.Trabajos
      teEntidadConvocante.DataContext = sr.Trabajos
      teNRL.DataContext = sr

      gcArqInter.ItemsSource = sr.ArqInter
      gcFirmas.ItemsSource = sr.ArqInter
      gcPromotores.ItemsSource = sr.Propiedades

      gcficheroscolegiados.ItemsSource = sr.FicherosColegiados
      gcFicherosColegio.ItemsSource = sr.FicherosColegio


      ' gcFirmas lists the architects through ItemsSource, while its DataContext holds the
      ' document's files.
      gcFirmas.DataContext = sr.FicherosColegiados

      Dim colGeneral As New List(Of Colegiado)
      ' The colegiado combo starts with every architect already on the document.
      For Each a In sr.ArqInter
        Dim ar As Colegiados = (From x As Colegiados In bd.Colegiados Where x.idColegiado = a.idColegiado).First
        Dim col As New Colegiado With {.id = ar.idColegiado, .Nombre = ar.Apellidos & ", " & ar.Nombre & " Nº Colegiado: " & ar.NumeroColegiado}
        colGeneral.Add(col)
      Next

      For Each c In (From x As colegiadosrelacionados In bd.colegiadosrelacionados Where x.idColegiadoPadre = Comun.idColegiado).ToList
        Try
          ' Only related colegiados without a leaving date are added. A NIF with no active match
          ' throws in First, and the empty Catch skips that one.
          Dim col = (From x As Colegiados In bd.Colegiados Where x.NIF = c.NIFColegiadoHijo AndAlso x.FechaBaja.HasValue = False).First
          ' Architects already listed are not added twice, since entries are compared by id.
          If colGeneral.Where(Function(x) x.id = col.idColegiado).Count = 0 Then
            Dim colNn As New Colegiado With {.id = col.idColegiado, .Nombre = col.Apellidos & ", " & col.Nombre & " Nº Colegiado: " & col.NumeroColegiado}
            colGeneral.Add(colNn)
          End If

        Catch

        End Try
      Next


      ' The combo is sorted by the displayed "surname, name, number" text.
      cbColegiado.ItemsSource = colGeneral.OrderBy(Function(x) x.Nombre)

      'Es para que se seleccione el inicio
      If If(sr.Trabajos.AprobacionAdministrativa, True) Then
        ' A job with no value for AprobacionAdministrativa opens on the Aprobación option.
        lbeiAprobacion.IsSelected = True
      Else
        lbiTramitacion.IsSelected = True
      End If
      ' Called directly to apply the chosen option, which also clears the fields of the other
      ' option on the job.
      Call lbeG2_SelectedIndexChanged(Nothing, Nothing)

    Catch ex As Exception
      DXMessageBox.Show(ex.Message, "Error")
    End Try

    ' On an error the document is still returned, possibly Nothing or only partly bound.
    Return sr
  End Function

  Private Sub ucSolRegistro_ValidarControl(sender As Object, e As ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
    ' The sender's parent is read late-bound; controls without these properties skip validation.
    Dim pts As PropiedadesTS = sender.parent.propiedadests
    If Not pts Is Nothing Then
      Dim sr As Documentos = apCL.DataContext
      Dim grt = sr.Trabajos
      Select Case pts.NombreCampo.ToLower
        Case "codigopostal"
          ' An empty postal code is not checked.
          If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" Then
            Dim codigoPostal As String = e.Value.ToString
            ' A code needs exactly five characters, and its first two must be a known province;
            ' for example 28001 is checked against province 28.
            If codigoPostal.Length <> 5 Then
              Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
            End If

            Dim provincia As String = codigoPostal.Substring(0, 2)
            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia) Then
              Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
            End If

            Dim municipios = bd.CodigosPostales.Where(Function(x) x.CodigoPostal = codigoPostal)
            ' The number of matching codes decides: none opens a dialog to add the code, one
            ' assigns its municipality, and several ask the user to pick one.
            Select Case municipios.Count
              Case 0
                Dim w As New dxwAgregarNuevoCodigoPostal(codigoPostal, apCL.dcn.BasesDatos(0), Comun.idColegiado)
                If w.ShowDialog Then
                  'Recargo
                  Dim NuevoCP = (From x As CodigosPostales In bd.CodigosPostales Where x.CodigoPostal = codigoPostal).First
                  ' The code is read again from bd after the dialog adds it, and its municipality
                  ' is assigned to the job.
                  grt.Municipios = NuevoCP.Municipios
                Else
                  Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                End If
              Case 1
                Dim Cp = (From x As CodigosPostales In bd.CodigosPostales Where x.CodigoPostal = codigoPostal).First
                grt.Municipios = Cp.Municipios
              Case Else
                '' Hay que habilitar el form para seleccionar el municipio
                Dim dxw As New dxwMunicipios(bd, codigoPostal)
                If dxw.ShowDialog Then
                  grt.Municipios = (From x As Municipios In bd.Municipios Where x.CodigoMunicipio = dxw.CodigoMunicipio).First
                Else
                  Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                End If
            End Select
          End If
        Case "codigomunicipio"
          ' TryCast gives Nothing for non-string values, and in Visual Basic Nothing compares
          ' equal to "", so the branch is skipped.
          Dim municipio = TryCast(e.Value, String)
          If municipio <> "" Then
            ' First throws if the municipality code is unknown, which fails the validation.
            Dim mun = (From m As Municipios In bd.Municipios Where m.CodigoMunicipio = municipio).First
            Dim provincia As String = mun.Provincias.Nombre
            teProvincia.EditValue = provincia
            tePoblacion.EditValue = mun.Nombre
          End If

      End Select
    End If
  End Sub

  Private Sub lbeG2_SelectedIndexChanged(sender As Object, e As System.Windows.RoutedEventArgs)
    Dim sr As Documentos = apCL.DataContext
    ' Index 0 is Aprobación and clears Presentado para; the other option is Tramitación and clears
    ' the approval type and agreement. The two flags are always set opposite each other.
    If lbeG2.SelectedIndex = 0 Then
      lcAprobacion.IsEnabled = True
      lcTramitacion.IsEnabled = False
      sr.Trabajos.TramitacionAdministrativa = False
      sr.Trabajos.AprobacionAdministrativa = True
      sr.Trabajos.idPresentadoPara = Nothing
      cbPresentadoPara.EditValue = Nothing
    Else
      lcAprobacion.IsEnabled = False
      lcTramitacion.IsEnabled = True
      sr.Trabajos.TramitacionAdministrativa = True
      sr.Trabajos.AprobacionAdministrativa = False
      sr.Trabajos.idTipoAprobacion = Nothing
      sr.Trabajos.idAcuerdoDe = Nothing
      cbTipoAprobacion.EditValue = Nothing
      cbAcuerdoDe.EditValue = Nothing
    End If
  End Sub

  Private Sub btNuevoPromotor_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
    Dim u As New ucEntidad("promotores")
    Dim w As dxwInicio = Window.GetWindow(Me)
    ' Opens the entity editor in promoter mode through the framework, in the window's document
    ' group, using this control's configuration and connection.
    ApCabLin.AbrirUcCL(u, w.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, Nothing, True, Nothing, New ApCabLin.Diseño(AddressOf Comun.Diseño),
      New ApCabLin.ErrorNoControlado(AddressOf Comun.ErrorNoControladoApCL))
  End Sub

  Private Sub apCL_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles apCL.CampoActualizado
    Dim pts As tsLayoutItem = sender.parent
    Dim sr As Documentos = apCL.DataContext
    Dim grt = sr.Trabajos
    Select Case pts.PropiedadesTS.NombreCampo.ToLower
      Case "codigopostal"
        ' A non-empty postal code fills town and province from the job; an empty one clears them
        ' together with the municipality and its code.
        If grt.CodigoPostal <> "" Then
          tePoblacion.EditValue = grt.NombrePoblacion
          teProvincia.EditValue = grt.NombreProvincia
        Else
          tePoblacion.EditValue = ""
          teProvincia.EditValue = ""
          grt.Municipios = Nothing
          grt.CodigoMunicipio = ""
        End If
    End Select
  End Sub

  Private Sub tvArqInter_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvArqInter.CellValueChanged
    Dim arg As ArqInter = e.Row
    Select Case e.Column.FieldName.ToLower
      Case "nifsdadtmp"
        ' FirstOrDefault avoids throwing; an unknown NIF clears both the NIF and the business
        ' name.
        Dim Sdad = (From x As Sociedades In bd.Sociedades Where x.NIF = arg.NIFSdadTmp).FirstOrDefault

        If Not Sdad Is Nothing Then
          arg.RazonSocialSdadTmp = Sdad.RazonSocial
        Else
          arg.RazonSocialSdadTmp = ""
          arg.NIFSdadTmp = ""
        End If

    End Select
  End Sub

  Private Sub tvArqInter_ValidateCell(sender As Object, e As GridCellValidationEventArgs) Handles tvArqInter.ValidateCell
    ' Only the temporary society NIF cell is checked.
    If e.Cell.Property = "NIFSdadTmp" Then
      Dim valor As String = CStr(e.Value)
      ' A blank NIF removes the society (AntesGuardar clears its ids), so only a typed NIF is
      ' looked up.
      If valor.NothingAVacio.Trim <> "" AndAlso Not (From x In bd.Sociedades Where x.NIF = valor).Any Then
        e.ErrorContent = "No existe la sociedad con ese cif"
        e.IsValid = False
      End If
    End If
  End Sub

  Private Sub beNIFSdadTmp_DefaultButtonClick(sender As Object, e As RoutedEventArgs) Handles beNIFSdadTmp.DefaultButtonClick
    ' The society picker needs a current row that already has a colegiado, since the dialog lists
    ' that colegiado's societies.
    If Not gcArqInter.CurrentItem Is Nothing Then
      Dim arg As ArqInter = gcArqInter.CurrentItem
      If arg.idColegiado > 0 Then
        Dim w As New dxwSociedadesProyectistas(bd, arg.idColegiado)
        If w.ShowDialog Then
          Dim nSdad = (From x As Sociedades In bd.Sociedades Where x.idSociedad = w.idSdad).First
          arg.NIFSdadTmp = nSdad.NIF
          arg.RazonSocialSdadTmp = nSdad.RazonSocial

          ' The chosen NIF is written into the open editor as well, then posted and closed so the
          ' grid commits it and redraws the row.
          tvArqInter.ActiveEditor.EditValue = arg.NIFSdadTmp
          tvArqInter.PostEditor()
          tvArqInter.CloseEditor()
          gcArqInter.RefreshRow(tvArqInter.FocusedRowHandle)
        End If
      End If
    End If
  End Sub

  Private Sub tvArqInter_ValidateRow(sender As Object, e As GridRowValidationEventArgs) Handles tvArqInter.ValidateRow
    Dim arg As ArqInter = e.Row
    ' A blank NIF on leaving the row clears both society ids, the same rule AntesGuardar applies
    ' on save.
    If arg.NIFSdadTmp.NothingAVacio = "" Then
      arg.idSdad = Nothing
      arg.idSociedad = Nothing
    End If
  End Sub
End Class
