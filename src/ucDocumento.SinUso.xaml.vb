Imports System.IO
Imports System.Windows.Forms
Imports DevExpress.Xpf.Bars
Imports tsWPF.Wpf.Controles
Imports System.Net.Mail
Imports tsWPF
Imports PKICOAS
Imports DevExpress.Xpf.Editors
Imports DevExpress.Data.Browsing
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.Xpf.Tree
Imports DevExpress.Xpf
Imports DevExpress.Xpf.TreeList
Imports DevExpress.Xpo.Metadata.Helpers
Imports DevExpress.Utils
Imports System.Windows.Input
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.Xpf.Docking
Imports DevExpress.XtraReports.UI
Imports DevExpress.Xpf.Spreadsheet
Imports DevExpress.Xpf.Grid
Imports bd_COASVD
Imports System.Printing
Imports SolderelCrypt
Imports FluentFTP
Imports tsZIP
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports tsUtilsPDF
Imports tsUtilsPDF.Cls_Eventos

Partial Public Class ucDocumento
    Inherits System.Windows.Controls.UserControl

    Implements tsWPF.IApCabLin

    Friend WithEvents btBajaOrden As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents btSubeOrden As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tvDestino As DevExpress.Xpf.Grid.TreeListView
    Friend WithEvents lcDocumentosExternos As DevExpress.Xpf.LayoutControl.LayoutControl
    Friend WithEvents biVerPDF As DevExpress.Xpf.Editors.ButtonInfo
    Friend WithEvents liDocNoSellable As tsWPF.tsLayoutItem
    Friend WithEvents biCancelardocns As DevExpress.Xpf.Editors.ButtonInfo
    Friend WithEvents biVerPDFNS As DevExpress.Xpf.Editors.ButtonInfo

#Region " Eventos tercera pestaña "

    Private Sub QuitaFichero_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btEliminaFichero.ItemClick
        ' Nothing is deleted when no row is current.
        If tvDestino.DataControl.CurrentItem IsNot Nothing Then
            tvDestino.DeleteSelectedRows()
        End If
    End Sub

    Private Sub LimpiarDestino_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btLimpiaDestino.ItemClick
        Dim cc As TreeListColumnCollection = Nothing, strNombreficheros As String = ""

        Dim o As TreeListView = tvDestino
        Dim dc As TreeListControl = o.DataControl
        ' Clearing between BeginDataUpdate and EndDataUpdate makes the tree refresh once instead
        ' of once per node.
        dc.BeginDataUpdate()

        cc = dc.Columns

        dc.ClearNodes()

        dc.EndDataUpdate()
    End Sub

    Private Sub GeneraPDF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btGeneraUnicoPDF.ItemClick
        ' With no visible nodes in the source tree there is nothing to merge, so no PDF is built.
        If Int64.Parse(tlcOrigen.VisibleNodesCount) = 0 Then
            Exit Sub
        End If

        Dim sarchivo As String = "", sruta As String = "", sDescripcion As String = ""

        'Control presentación cita ministerial
        If VerificarCitaMinisterialCambioPresentacion = False Then
            ' Generation stops when the ministerial appointment check fails.
            Exit Sub
        End If

        'Lanzamos la generación del pdf único, porque si no solo se actualizaba el primer pdf del documento firmado
        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        ' All pages are regenerated in one call. Any exception is reported and also marks the
        ' single PDF as not generated.
        Try

            'unpdffirmado
            AdjuntarDocumentoUnPdfFirmado(0, False)

        Catch ex As Exception

            'Implantación de una marca de que ha ido la generación de unpdf firmado para incorporar información al estadístico.
            _archivoPdfUnicoGenerado = False

            MsgBox("Error al generar el archivo PDF único firmado. " & ex.Message & vbCrLf & "Compruebe que sólo un archivo no está siendo ya usado por la aplicación", vbCritical + vbOKOnly, "Error")
        Finally
            ' Clears the busy indicator whether generation succeeded or failed.
            tVProcesos.IsBusy = False
        End Try

    End Sub

    Private Sub BajaFichero_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btBajaOrden.ItemClick

        ' Nothing is moved when no row is current in the destination tree.
        Dim dr As DataRow = tvDestino.DataControl.GetDataRow(tvDestino.DataControl.CurrentItem)
        If dr Is Nothing Then Exit Sub


        ' Rows of TIPO "A" hang under a parent row whose id is in their idpadre. This branch moves
        ' such a row in the underlying table past the next row of the same parent, then reselects
        ' and expands the parent.
        If dr("TIPO") = "A" Then
            Dim posiciondrmaster As Integer = 0
            ' The parent's position is counted in the table's row order. If no id matches, the count
            ' ends equal to the number of rows.
            For Each f In DirectCast(tvDestino.DataControl.ItemsSource, DataTable).Rows
                If f("id") = dr("idpadre") Then
                    Exit For
                End If
                posiciondrmaster += 1
            Next

            ' ItemsSource must be a DataTable, or this cast throws InvalidCastException.
            Dim dtoriginal As DataTable = DirectCast(tvDestino.DataControl.ItemsSource, DataTable)

            ' The parent is read before the move, which may shift its index.
            Dim drmaster As DataRow = dtoriginal.Rows.Item(posiciondrmaster)
            Dim drsiguiente As DataRow = dtoriginal.Rows.Cast(Of DataRow).Skip(dtoriginal.Rows.IndexOf(dr) + 1).FirstOrDefault(Function(r) r("idpadre").Equals(dr("idpadre")))
            If drsiguiente IsNot Nothing Then
                Dim drmovida As DataRow = dtoriginal.NewRow
                drmovida.ItemArray = dr.ItemArray
                dtoriginal.Rows.Remove(dr)
                dtoriginal.Rows.InsertAt(drmovida, dtoriginal.Rows.IndexOf(drsiguiente) + 1)
            End If
            tvDestino.DataControl.SelectItem(dtoriginal.Rows.IndexOf(drmaster))
            tvDestino.DataControl.RefreshData()
            tvDestino.DataControl.ExpandNode(tvDestino.DataControl.FindRowByValue(drmaster("id")))
        Else
            ' Rows that are not TIPO "A" change order among their siblings.
            tvDestino.DataControl.MoveCurrentNodeDown()
        End If
    End Sub

    Private Sub SubeFichero_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btSubeOrden.ItemClick

        Dim dr As DataRow = tvDestino.DataControl.GetDataRow(tvDestino.DataControl.CurrentItem)
        If dr Is Nothing Then Exit Sub

        ' Same handling as in BajaFichero_ItemClick. Rows of TIPO "A" move before the previous row
        ' of the same parent, and their parent is reselected and expanded.
        If dr("TIPO") = "A" Then
            Dim posiciondrmaster As Integer = 0
            For Each f In DirectCast(tvDestino.DataControl.ItemsSource, DataTable).Rows
                If f("id") = dr("idpadre") Then
                    Exit For
                End If
                posiciondrmaster += 1
            Next

            Dim dtoriginal As DataTable = DirectCast(tvDestino.DataControl.ItemsSource, DataTable)

            Dim drmaster As DataRow = dtoriginal.Rows.Item(posiciondrmaster)
            Dim dranterior As DataRow = dtoriginal.Rows.Cast(Of DataRow).Take(dtoriginal.Rows.IndexOf(dr)).LastOrDefault(Function(r) r("idpadre").Equals(dr("idpadre")))
            If dranterior IsNot Nothing Then
                Dim drmovida As DataRow = dtoriginal.NewRow
                drmovida.ItemArray = dr.ItemArray
                dtoriginal.Rows.Remove(dr)
                dtoriginal.Rows.InsertAt(drmovida, dtoriginal.Rows.IndexOf(dranterior))
            End If
            tvDestino.DataControl.SelectItem(dtoriginal.Rows.IndexOf(drmaster))
            tvDestino.DataControl.RefreshData()
            tvDestino.DataControl.ExpandNode(tvDestino.DataControl.FindRowByValue(drmaster("id")))
        Else
            tvDestino.DataControl.MoveCurrentNodeUp()
        End If
    End Sub

    Private Sub gcDestino_SelectedItemChanged(sender As Object, e As SelectedItemChangedEventArgs) Handles gcDestino.SelectedItemChanged
        ' The state that HabilitaBodega sets is worked out again on every change of the
        ' destination selection.
        HabilitaBodega()
    End Sub

#End Region '/eventos tercera pestaña

#Region "Visionador PDF"

    Private Sub VisualizarDocumento(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If tvDestino.DataControl.CurrentNode Is Nothing Then Exit Sub

        Dim rcurrent As DataRowView = tvDestino.DataControl.CurrentItem
        Dim drcurrent As DataRow = rcurrent.Row

        If TypeOf sender Is PdfViewer Then
            ' Column 1 of the destination row holds the file path. The file must exist before the
            ' viewer gets it.
            Dim ofile As New System.IO.FileInfo(drcurrent.item(1))
            If ofile.Exists Then
                Try
                    ' On success the method returns early. A missing file, a non-PdfViewer sender
                    ' or a load error all end at the message below.
                    DirectCast(sender, PdfViewer).DocumentSource = drcurrent.item(1)
                    Return
                Catch ex As Exception

                End Try
            End If
        End If
        MsgBox("No es posible visualizar el documento seleccionado.", vbOKOnly Or vbInformation, "Información")
    End Sub

    Private Sub Girar90(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf sender Is PdfViewer Then
            DirectCast(sender, PdfViewer).RotateClockwise()
        End If
    End Sub

    Private Sub Girar180(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf sender Is PdfViewer Then
            ' Two clockwise quarter turns give 180 degrees.
            DirectCast(sender, PdfViewer).RotateClockwise()
            DirectCast(sender, PdfViewer).RotateClockwise()
        End If
    End Sub

    Private Sub Girar270(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf sender Is PdfViewer Then
            ' One counterclockwise quarter turn gives the same page as three clockwise ones, which
            ' is 270 degrees.
            DirectCast(sender, PdfViewer).RotateCounterclockwise()
        End If
    End Sub

    Private Sub Actualizar(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf sender Is PdfViewer Then
            Try
                ' The source is cleared and set again so the viewer loads the document again; the
                ' same value alone raises no change. A failed reload shows VisualizarDocumento's message.
                Dim Fuente = DirectCast(sender, PdfViewer).DocumentSource
                DirectCast(sender, PdfViewer).DocumentSource = Nothing
                DirectCast(sender, PdfViewer).DocumentSource = Fuente
            Catch
                MsgBox("No es posible visualizar el documento seleccionado.", vbOKOnly Or vbInformation, "Información")
            End Try
        End If
    End Sub

#End Region '/Visionador PDF

#Region "Galería Ficheros"

    Private Sub PonerSeleccionado(sender As Object, e As RoutedEventArgs)

        ' Under procedure 3034 the current row is not marked as selected.
        If _codigoProcedimiento <> 3034 Then
            Dim o As DevExpress.Xpf.Grid.TableView = sender
            If o.DataControl.CurrentItem IsNot Nothing Then
                ' Writes the flag on the underlying DataRow, so readers of the table see it as
                ' well as the grid.
                DirectCast(o.DataControl.CurrentItem, DataRowView).Row.Item("seleccionado") = True
            End If
        End If

    End Sub

#End Region

#Region " Gestión Control Origen y Destino "

    Private Sub ComienzoArrastrar(sender As Object, e As DevExpress.Xpf.Grid.DragDrop.TreeListStartDragEventArgs)
        'Comienzan a arrastrar, cargamos el origen en la cola
        If codigoProcedimiento = 3034 Then
            ' Dragging from the source tree is not started for procedure 3034.
            Return
        End If

        Dim o As TreeListView = tvOrigen
        Dim dc As TreeListControl = o.DataControl
        ' Every exit after BeginDataUpdate has to call EndDataUpdate, including the early exit
        ' below. Otherwise the tree stays locked for updates.
        dc.BeginDataUpdate()

        Dim cc = dc.Columns
        If dc.CurrentItem Is Nothing Then
            'No hay información seleccionada, salimos 
            dc.EndDataUpdate()
            Exit Sub
        End If

        Dim dr = DirectCast(dc.CurrentItem, DataRowView).Row

        Dim odestino As TreeListView = tvDestino
        Dim rf = If(odestino.DataControl.CurrentItem Is Nothing, Nothing, DirectCast(odestino.DataControl.CurrentItem, DataRowView).Row)
        Dim strNombrefichero As String = ""

        dc.EndDataUpdate()
        ' Leaving Cancel False lets the drag go ahead once a source row is current.
        e.Cancel = False


    End Sub


    Private Sub Destino_StartDrag(sender As Object, e As DevExpress.Xpf.Grid.DragDrop.TreeListStartDragEventArgs)
    End Sub


    Private Sub TreeListDragDropManager_DragOver(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.DragDrop.TreeListDragOverEventArgs)
    End Sub

    Private Sub TreeListDragDropManager_Drop(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.DragDrop.TreeListDropEventArgs)
    End Sub


#End Region

#Region "Directorio manual y Alfresco"
    Private Sub rbHerramientaExterna_Checked(sender As Object, e As RoutedEventArgs)

        'Comprobamos que el formulario está cargado para no borrar información incorrectamente.
        If _frmCARGADO = True Then
            ' The prompt only appears once the form has finished loading. Switching during load
            ' changes the panels without asking.
            Dim ld = MsgBox(SolderelVD.Resources.resSolderel.C_VeriechaDocResrc_001, MsgBoxStyle.YesNo, "Confirmación") 'Se va a proceder a borrar los ficheros que Usted haya aportado, ¿Desea continuar?

            ' On No, the radio buttons are set back so the previous tool stays checked, and the
            ' panels are left as they are.
            If ld = MsgBoxResult.No Then

                If rbHerramientaSolderel.IsChecked = True Then
                    rbHerramientaExterna.IsChecked = False
                Else
                    rbHerramientaSolderel.IsChecked = True
                End If
                Exit Sub

            ElseIf ld = MsgBoxResult.Yes Then

                'Asignamos origencarga = Solderel   --> Esto le indica a Solderel que sus ficheros son ajenos a ella, importante para generación estadístico.
                origenCarga = "solderel"
                rbHerramientaSolderel.IsChecked = False

                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

            End If

            'El formulario todavía no está cargado, por tanto, no insertamos información sobre lo que anteriormente tuviera en el grid de destino            
        End If

        'Teniendo en cuenta que estamos en Alfresco, hacemos invisible el panel de búsqueda de SOLDEREL 
        rbHerramientaSolderel.IsChecked = False
        ' Hidden keeps the panel's layout space, unlike Collapsed.
        gHerramientaSOLDEREL.Visibility = Visibility.Hidden

        'Haciendo visible el panel de búsqueda de Alfresco
        lcDocumentosExternos.Visibility = Visibility.Visible
        ' Puts the caret in the external document search box so the user can type at once.
        beDocumentoExterno.Focus()

        'Escondemos el site 
        asignarColapsoaControlGrupo(cseCabecera, "lgSubSiteDocumento", "Hidden")


    End Sub

    Private Sub rbHerramientaSolderel_Checked(sender As Object, e As RoutedEventArgs)

        'Comprobamos que el formulario está cargado para no borrar información incorrectamente.
        If _frmCARGADO = True Then
            Dim ld = MsgBox(SolderelVD.Resources.resSolderel.C_VeriechaDocResrc_001, MsgBoxStyle.YesNo, "Confirmación") 'Se va a proceder a borrar los ficheros que Usted haya aportado, ¿Desea continuar?

            ' On No, the radio buttons are set back so the previous tool stays checked, and the
            ' panels are left as they are.
            If ld = MsgBoxResult.No Then

                If rbHerramientaExterna.IsChecked = True Then
                    rbHerramientaSolderel.IsChecked = False
                Else
                    rbHerramientaExterna.IsChecked = True
                End If
                Exit Sub

            ElseIf ld = MsgBoxResult.Yes Then

                'Asignamos origencarga = Solderel   --> Esto le indica a Solderel que sus ficheros son ajenos a ella, importante para generación estadístico.
                origenCarga = "solderel"
                rbHerramientaExterna.IsChecked = False

                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

            End If

            'El formulario todavía no está cargado, por tanto, no insertamos información sobre lo que anteriormente tuviera en el grid de destino            
        End If


        'Teniendo en cuenta que estamos en Solderel, hacemos invisible el panel de búsqueda de Alfresco
        rbHerramientaExterna.IsChecked = False
        ' Hidden keeps the panel's layout space, unlike Collapsed.
        lcDocumentosExternos.Visibility = Visibility.Hidden

        'Haciendo visible el panel de búsqueda de Solderel 
        gHerramientaSOLDEREL.Visibility = Visibility.Visible

        'Mostramos el control de site
        asignarColapsoaControlGrupo(cseCabecera, "lgSubSiteDocumento", "Visible")

    End Sub
#End Region

    Private Sub MenuInsertarAdjuntoPorPCArchivo_Click(sender As Object, e As RoutedEventArgs)
        InsertarAdjuntosPorPCArchivo()
    End Sub

    Private Sub MenuInsertarAdjuntoGoogleDrive_Click(sender As Object, e As RoutedEventArgs)
        InsertarAdjuntosPorDrive()
    End Sub

    Private Sub MenuInsertarAdjuntoPorHerramientaSOLDEREL_Click(sender As Object, e As RoutedEventArgs)
        InsertarAdjuntosPorBuscadorSolderel()
    End Sub

    Private Sub FirmasEditar_UnboundExpressionEditorCreated(sender As Object, e As DevExpress.Xpf.Grid.UnboundExpressionEditorEventArgs)
        ' Cancelling stops the unbound expression editor from opening on the signatures grid.
        e.Cancel = True
    End Sub

End Class
