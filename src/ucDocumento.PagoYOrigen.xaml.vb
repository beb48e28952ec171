' Handles the document editor's toolbar and panel actions: paying registration costs through a web
' page, browsing a source folder tree, computing costs before signing, and rotating PDF files. The
' pay button and the cost button both go through CalcularGastosYFirma, which saves through apCL,
' assigns registry numbers when needed, builds the layout PDF and checks the payment before
' handing signing to EnlacePKI. The source explorer keeps its tree in the shared field fs, which
' VerDirectorioManual rebuilds and tlcOrigen displays. Selecting a child raises HijoSeleccionado,
' and fsHijoSeleccionado then highlights files already listed in gcDestino. The handlers read the
' edited document from apCL.DataContext, and bd is the shared database context that is closed on
' unload.
Imports System.Data.Entity.Core.Objects
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows.Markup
Imports System.Windows.Shapes
Imports bdCOASVD
Imports bdCOASVD.Utilidades
Imports DevExpress.Data.Filtering
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports DevExpress.Utils.Commands
Imports DevExpress.Utils.Extensions
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB.Helpers
Imports DevExpress.Xpo.Helpers
Imports DevExpress.XtraReports.UI
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking.Base
Imports FluentFTP
Imports tsl5.crypt
Imports tsl5.Extensiones
Imports tsWPF
Imports TSpdfUtils
Imports System.Text.Json
Imports DevExpress.Xpo.DB
Imports System.Collections.Generic
Imports Path = System.IO.Path
Imports PelroNix.ExploradorOrigen

Partial Public Class ucDocumento
    Inherits System.Windows.Controls.UserControl

#Region "botones bandeja herramientas"
    ''' <summary>
    ''' Takes one of two payment routes depending on urlPago. With an external URL, the service is
    ''' first asked whether the document was already paid. Without one, the payment page opens only
    ''' while the advance-payment field is still editable. Both routes first recompute costs through
    ''' CalcularGastosYFirma(False), which also saves the document.
    ''' </summary>
    Private Sub btPagarViaWeb_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim documento As Documentos = apCL.DataContext
            Dim Errornro As Integer
            If urlPago <> "" Then
                Dim wcfSolderelExterno = Comun.ObtieneWCFSolderelExterno()
                Dim autenticador = EnlacePKI.ObtieneAutenticador(wcfSolderelExterno, 1)
                ' Errornro is filled by the call. Here zero allows paying, and any other value
                ' shows the already-paid message.
                Dim importePagado As Double = wcfSolderelExterno.ObtieneImportePagado(autenticador, documento.idDocumento, Errornro)
                If Errornro = 0 Then
                    If CalcularGastosYFirma(False) Then
                        If documento.ImporteGastos > 0 Then
                            ' cl is a hash of a fixed prefix joined to the document id, and it is
                            ' sent together with the id.
                            Dim cl As String = SHA1("GarsaNor." + documento.idDocumento.ToString)
                            ' The advance amount is set to the cost before the browser opens, but
                            ' it is not saved here.
                            documento.ImportePagoAnticipado = documento.ImporteGastos
                            Process.Start(urlPago + "?id=" + documento.idDocumento.ToString() + "&cl=" + cl)
                        Else
                            DXMessageBox.Show("El documento no tiene gastos de registro", "Atención")
                        End If
                    End If
                Else
                    DXMessageBox.Show("El documento ya fue pagado, por lo que no se puede volver a pagar", "Error")
                End If
            Else
                If teImportePagoAnticipado.IsEnabled Then
                    If CalcularGastosYFirma(False) Then
                        If documento.ImporteGastos > 0 Then
                            Dim urlNP As String = "&np=1"
                            Dim numPagos As Integer = 1
                            ' numPagos is the highest NumeroFichero among the attached files. A
                            ' value above 1 together with an existing reference switches np to 2
                            ' and passes the earlier reference as rpa.
                            If documento.FicherosColegiados.Any Then numPagos = documento.FicherosColegiados.Max(Function(x) x.NumeroFichero)
                            If numPagos > 1 And Not documento.ReferenciaPagoAnticipado.NothingAVacio = "" Then
                                urlNP = "&np=2&rpa=" + documento.ReferenciaPagoAnticipado
                            End If
                            documento.ImporteGastos = Comun.CalculaGastos(documento)
                            documento.ImportePagoAnticipado = documento.ImporteGastos
                            ' Converts the amount to cents: costs of 12.34 give 1234, which is
                            ' sent as i and also appended to the NIF for the control digit.
                            Dim Importe As Int64 = CLng(documento.ImporteGastos * 100)
                            If documento.ImporteGastos = 0 Then Throw New Exception("El documento no tiene importe de gastos")
                            ' The NIF comes from the focused gcFirmas row cast to ArqInter. If no
                            ' row is focused, the cast fails and the Catch shows the message.
                            Dim digitoControl As String = EnlacePKI.DigitoControlSOLDEREL(CType(Me.gcFirmas.GetFocusedRow, ArqInter).Colegiados.NIF + Importe.ToString)
                            Dim url As String = "http://www.pagos-registro.example/raiz/visado/costesVisado/prePagoCostes.aspx?X_dni=" + CType(Me.gcFirmas.GetFocusedRow, ArqInter).Colegiados.NIF + "&i=" + Importe.ToString + "&tt=" + documento.TiposDocumentos.Codigo + urlNP + "&dc=" + digitoControl
                            Process.Start(url)
                        Else
                            DXMessageBox.Show("El documento no tiene gastos de registro", "Atención")
                        End If
                    End If
                Else
                    DXMessageBox.Show("El documento ya tiene asignada una referencia de pago, por lo que no se puede volver a pagar", "Error")
                End If
            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Atención")
        End Try
    End Sub
#End Region

#Region "botones bandeja explorador origen"
    Private Sub biVerDirectorio_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Pushes the typed text into the bound source before EditValue is read, so text typed
            ' just before clicking or pressing Enter is taken into account.
            Dim bx As System.Windows.Data.BindingExpression = beDirectorioManual.GetBindingExpression(DevExpress.Xpf.Editors.BaseEdit.EditValueProperty)
            If bx IsNot Nothing Then
                bx.UpdateSource()
            End If
            beDirectorioManual.DoValidate()
            ' When the explorer already shows the whole system and the box is empty, only the
            ' focused node is refreshed and the tree is not rebuilt.
            If fs.SistemaEntero AndAlso (beDirectorioManual.EditValue Is Nothing _
                    OrElse beDirectorioManual.EditValue.ToString() = "") Then
                Actualizar(Nothing, Nothing)
                Return
            End If
            VerDirectorioManual(beDirectorioManual.EditValue)
            ' Rebinds the tree to the new fs and expands the first root node so the chosen
            ' folder's contents are visible.
            tlcOrigen.DataContext = fs
            If tlcOrigen.View.Nodes IsNot Nothing AndAlso tlcOrigen.View.Nodes.Count > 0 Then
                tlcOrigen.View.Nodes(0).IsExpanded = True
            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds fs: a path gives a tree rooted at that folder, and an empty value gives the default
    ''' tree. Any failure, including a missing folder, clears the box and binds an empty tree. The
    ''' caller still assigns fs to tlcOrigen afterwards.
    ''' </summary>
    Private Sub VerDirectorioManual(Valor As String)
        Try
            If Valor <> "" Then
                If Not Directory.Exists(Valor) Then Throw New Exception("No existe el directorio")
                fs = New ExploradorOrigen.fileSystem(Valor)
            Else
                fs = New ExploradorOrigen.fileSystem
            End If
            ' Removing the handler before adding it keeps a single subscription of
            ' fsHijoSeleccionado on this fs.
            RemoveHandler fs.HijoSeleccionado, AddressOf fsHijoSeleccionado
            AddHandler fs.HijoSeleccionado, AddressOf fsHijoSeleccionado
        Catch ex As Exception
            DXMessageBox.Show("Directorio no válido o permiso denegado", "Error")
            beDirectorioManual.EditValue = ""
            tlcOrigen.DataContext = New ExploradorOrigen.fileSystem
        End Try
    End Sub

    Private Sub beDirectorioManual_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Dim fbd As New System.Windows.Forms.FolderBrowserDialog
        If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            beDirectorioManual.EditValue = fbd.SelectedPath
            ' Makes the box editable after a folder is picked, then loads the folder through the
            ' same path as the view button.
            beDirectorioManual.IsTextEditable = True
            beDirectorioManual.IsReadOnly = False
            biVerDirectorio_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Enter in the folder box acts like pressing the view button.
    ''' </summary>
    Private Sub beDirectorioManual_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Or e.Key = Input.Key.Enter Then
            biVerDirectorio_Click(Nothing, Nothing)
        End If
    End Sub
#End Region

    Private Sub ucDocumento_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If apCL.Estado = EstadosCablin.Edicion Then
            Dim documento As Documentos = Me.DataContext
        End If
        ' Closes the shared connection if it is open. Errors during the close are swallowed so
        ' unloading always completes.
        Try
            If bd IsNot Nothing AndAlso bd.Connection.State = ConnectionState.Open Then
                bd.Connection.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

#Region "Treeview del destino"
    ''' <summary>
    ''' Marks each folder node (empty NombreFichero) that has a child, and every ancestor up to the
    ''' root, as ContieneHijos. Example: folder C has parent B and B has parent A; if any node has
    ''' idPadre = C, then C, B and A are all set to True.
    ''' </summary>
    Private Sub EstableceContieneHijos()
        Dim destinos As List(Of Nodo) = gcDestino.ItemsSource
        For Each q In destinos.Where(Function(x) x.NombreFichero = "")
            Dim rq = q
            rq.ContieneHijos = False
            If destinos.Any(Function(x) x.idPadre = rq.id) Then
                Dim seg As Nodo = rq
                Do
                    seg.ContieneHijos = True
                    If seg.idPadre IsNot Nothing Then
                        ' First throws if idPadre points to an id not in the list. The walk stops
                        ' at a node whose idPadre is Nothing.
                        seg = destinos.First(Function(x) x.id = seg.idPadre)
                    Else
                        Exit Do
                    End If
                Loop
            End If
        Next
        ' The grid is refreshed so it shows the changed flags.
        gcDestino.RefreshData()
    End Sub

#End Region

#Region "Pago / Gastos"
    Private Sub btCalcularGastos_Click(sender As Object, e As RoutedEventArgs) Handles btCalcularGastos.Click
        ' An editable advance-payment field means no costs have been assigned yet; otherwise only
        ' a message is shown.
        If teImportePagoAnticipado.IsEnabled Then
            CalcularGastosYFirma(False)
        Else
            DXMessageBox.Show("Gastos de registros ya asignados a este documento.")
        End If
    End Sub

    ''' <summary>
    ''' Returns False when Guardar reports True or when anything throws, and True once costs (and
    ''' the signature, if Firmar) are processed. The steps run in this order: reject documents
    ''' started on paper, save, assign NTL/NRL, lay out the PDF, compute costs, verify payment, then
    ''' sign.
    ''' </summary>
    Public Function CalcularGastosYFirma(Firmar As Boolean) As Boolean
        Dim documento As Documentos = apCL.DataContext
        Try
            ' A document with an expedient number but no NRL counts as started on paper and is
            ' refused.
            If documento.NRL.NothingAVacio = "" AndAlso documento.NumeroExpedienteDocumento.NothingAVacio <> "" Then
                Throw New Exception("No se pueden firmar documentos que se iniciaron en papel.")
            End If
            ' Processing continues only when Guardar returns False.
            If Not apCL.Guardar(Nothing, Nothing, True, False) Then
                If Firmar Or documento.NRL.NothingAVacio = "" Then
                    'Asignamos el NTL y NRL al documento si no se genero con el registro SOLDEREL
                    EnlacePKI.GenerarRegistroFicheroAFirmar(documento, bd)
                    ' Checks NTL and NRL with the focused signer's NIF, then saves again with the
                    ' last argument set to True.
                    EnlacePKI.CompruebaNTLyNRL(bd, apCL.DataContext, CType(Me.gcFirmas.GetFocusedRow, ArqInter).Colegiados.NIF)
                    apCL.Guardar(Nothing, Nothing, True, True)
                End If
                Dim NRL As String = ""
                Dim Url As String = ""
                ' Documents in any state other than 3 get a regenerated layout from GeneraPDF,
                ' which fills NRL and Url by reference.
                If Not (documento.idEstado = 3) Then
                    'Se establece la maquetación
                    GeneraPDF(False, NRL, Url)
                    If documento.FicherosColegiados.Count > 0 Then
                        ' Only the highest-numbered file has its two base hashes blanked: with
                        ' files 1, 2 and 3, only file 3 changes.
                        Dim ftd As FicherosColegiados = documento.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last
                        ftd.HashFichBase1 = ""
                        ftd.HashFichBase2 = ""
                    End If
                Else
                    'Si el documento fue generado en el Organismo y se devolvio firmado y le ha adjuntado el fichero definitivo
                    'lo seleccionamos para luego firmarlo en lugar de generar la maquetación
                    If documento.DocumentoGeneradoExternamenteAdjunto Then
                        Url = documento.DocumentoExternoAdjunto
                    Else
                        Url = ""
                    End If
                End If
                'Calculo importe de gastos de registro
                If documento.Trabajos.Enumeraciones.Codigo <> "TIPTRA.VISADO" Then
                    ' Costs are computed only for work not coded as visado. A result of zero or
                    ' less skips every payment check.
                    Dim gastos = Comun.CalculaGastos(documento)
                    If gastos > 0 Then
                        documento.ImporteGastos = gastos
                        If Firmar Then
                            If urlPago = "" Then
                                If documento.ReferenciaPagoAnticipado = "" Then Throw New Exception("La referencia de pago e importe son obligatorios si el documento tiene gastos de registro")
                                ' The reference must split on "-" into exactly two parts, for
                                ' example "A-B" but not "A-B-C". It is accepted only when the
                                ' control digit of the first part equals the second part, ignoring
                                ' case.
                                Dim ref = documento.ReferenciaPagoAnticipado.NothingAVacio.Split("-"c)
                                If ref.Length <> 2 Then Throw New Exception("Referencia de pago incorrecta.")
                                If EnlacePKI.DigitoControlSOLDEREL(ref(0)).ToUpper <> ref(1).ToUpper Then Throw New Exception("Referencia de pago incorrecta")
                                ' A mismatch between the computed cost and the advance amount only
                                ' warns; signing still goes ahead.
                                If gastos <> documento.ImportePagoAnticipado Then DXMessageBox.Show("El importe de gastos calculado no coincide, puede que no sea admitido a registro en el SOLDEREL.", "Atención")
                            Else
                                Dim wcfSolderelExterno = Comun.ObtieneWCFSolderelExterno()
                                Dim autenticador = EnlacePKI.ObtieneAutenticador(wcfSolderelExterno, 1)
                                Dim Errornro As Integer
                                ' On this route, Errornro zero stops signing and asks the user to
                                ' pay first. Any other value continues and later becomes the
                                ' payment reference.
                                Dim importePagado As Double = wcfSolderelExterno.ObtieneImportePagado(autenticador, documento.idDocumento, Errornro)
                                If Errornro = 0 Then
                                    Throw New Exception("Antes de poder firmar el documento debe pagarlo. Pulse en el botón pagar via web.")
                                Else
                                    If gastos <> importePagado Then
                                        DXMessageBox.Show("El importe de gastos calculado no coincide, puede que no sea admitido a registro en el SOLDEREL.", "Atención")
                                    End If
                                End If
                                'Asignamos la referencia de pago anticipado con el recurso de la web externa
                                documento.ReferenciaPagoAnticipado = Errornro.ToString()
                            End If
                        End If
                    End If
                End If
                ' Signing receives Url, which holds the generated layout, the attached external
                ' file, or an empty string.
                If Firmar Then
                    EnlacePKI.FirmarClick(bd, apCL, apCL.DataContext, CType(Me.gcFirmas.GetFocusedRow, ArqInter).Colegiados.NIF, Url)
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any failure clears the payment reference. Cancellations whose code matches
            ' PROCESO_CANCELADO.* produce no message.
            documento.ReferenciaPagoAnticipado = ""
            If Not PKICOAS.TSException.Es(ex, "PROCESO_CANCELADO.*", PKICOAS.TSException.ModoBusquedaEnum.Codigo) Then
                DXMessageBox.Show(ex.Message, "Atención")
            End If
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Highlights a selected file when its full path matches, ignoring case, the RutaFichero of any
    ''' destination node. Items of other types are left unchanged.
    ''' </summary>
    Private Sub fsHijoSeleccionado(item As Object)
        If item IsNot Nothing Then
            If item.GetType Is GetType(FileSystemItemModel) AndAlso gcDestino.ItemsSource IsNot Nothing Then
                Dim destinos As List(Of Nodo) = gcDestino.ItemsSource
                Dim fichero As FileSystemItemModel = item
                fichero.Resaltar = destinos.Any(Function(x) x.RutaFichero.ToUpper = fichero.FullName.ToUpper)
            End If
        End If
    End Sub

#Region "Visado Urgente"
    ''' <summary>
    ''' The urgent flag can be turned on only when the work's municipality belongs to the province
    ''' named SEVILLA. Otherwise the change is cancelled and the flag is reset to False. Turning the
    ''' flag off is not checked.
    ''' </summary>
    Private Sub ceVisadoUrgente_EditValueChanging(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangingEventArgs)
        Dim doc As Documentos = apCL.DataContext
        If e.NewValue = True Then
            If doc.Trabajos.Municipios Is Nothing Then
                DXMessageBox.Show("No se puede establecer como trabajo urgente si no ha definido el municipio del trabajo")
                e.IsCancel = True
                doc.VisadoUrgente = False
            Else
                If doc.Trabajos.Municipios.Provincias.Nombre <> "SEVILLA" Then
                    DXMessageBox.Show("El visado urgente no está disponible para municipios de fuera de la provincia de SEVILLA")
                    e.IsCancel = True
                    doc.VisadoUrgente = False
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Action 1 sets AutorizacionDescargaOrganismos to True and action 2 sets it to False. The
    ''' change is written through a separate short-lived connection to the first database, not
    ''' through bd or apCL.
    ''' </summary>
    Private Sub apCL_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles apCL.EjecutarAccion
        Select Case idAccion
            Case 1, 2
                Dim documento As Documentos = apCL.DataContext
                Using bd = Utilidades.NuevaConexion(apCL.dcn.BasesDatos(0), False)
                    Dim doc = bd.Documentos.First(Function(x) x.idDocumento = documento.idDocumento)
                    doc.AutorizacionDescargaOrganismos = idAccion = 1
                    bd.SaveChanges()
                End Using
                DXMessageBox.Show("Operación realizada correctamente", "Atención")
        End Select
    End Sub

    ''' <summary>
    ''' Opens the focused source file with its associated application, reading fullname late-bound.
    ''' </summary>
    Private Sub VisualizarDocumento(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim ps = tlvOrigen.FocusedNode.Content.fullname
        Process.Start(ps)
    End Sub

    ''' <summary>
    ''' The rotation handlers pass the focused node's path and the angle to GirarPDF.
    ''' </summary>
    Private Sub Girar180(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim nf = tlvOrigen.FocusedNode.Content.fullname
        GirarPDF(nf, 180)
    End Sub

    Private Sub Girar90(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim nf = tlvOrigen.FocusedNode.Content.fullname
        GirarPDF(nf, 90)
    End Sub

    Private Sub Girar270(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim nf = tlvOrigen.FocusedNode.Content.fullname
        GirarPDF(nf, 270)
    End Sub
    ''' <summary>
    ''' Refreshes while keeping focus: it remembers the focused item's full path, reloads, then
    ''' refocuses and expands the node with that key. With nothing focused, nothing is refreshed.
    ''' </summary>
    Private Sub Actualizar(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim focItemPd = TryCast(tlvOrigen.FocusedNode?.Content, FileSystemItemModelBase)
        Dim nf As String = If(focItemPd Is Nothing, "", focItemPd.FullName)
        If nf <> "" Then
            tlcOrigen.RefreshData()
            Dim nodo = tlcOrigen.View.GetNodeByKeyValue(nf)
            tlcOrigen.View.FocusedNode = nodo
            If tlcOrigen.View.FocusedNode IsNot Nothing Then
                tlcOrigen.View.FocusedNode.IsExpanded = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a rotated copy next to the original without overwriting any file. For a.pdf at 90
    ''' degrees it tries a_Rotado90.pdf, then a_Rotado90-1.pdf, then a_Rotado90-2.pdf, until a name
    ''' is free.
    ''' </summary>
    Private Sub GirarPDF(Fichero As String, Grados As Integer)
        Dim nf As String
        Dim p As String = "_Rotado" + Grados.ToString
        Dim i As Integer
        Do
            If i > 0 Then
                p = "_Rotado" + Grados.ToString + "-" + i.ToString
            End If
            nf = System.IO.Path.GetDirectoryName(Fichero) + "\" + System.IO.Path.GetFileNameWithoutExtension(Fichero) + p + ".pdf"
            i += 1
        Loop While System.IO.File.Exists(nf)
        pdf.RotarPdf(Fichero, nf, Grados)
        ' Refreshes the tree so the new file appears.
        tlcOrigen.RefreshData()
    End Sub


End Class
