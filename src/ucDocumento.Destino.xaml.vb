' Destination side of a document editor: files are dragged from an origin tree of file-system
' items (tlcOrigen) into a destination tree of Nodo rows (gcDestino), then reordered or removed
' there. Those rows drive GeneraPDF, which builds the main PDF and an optional attachment PDF
' under cap.RutaDatos. Drag handling runs in order: ComienzoArrastrar swaps the dragged rows for
' fresh copies, DragOver decides where a drop is allowed, and Drop turns each copy into a Nodo and
' marks its ancestors as having children. ResaltaFicheros re-syncs the highlight flag of origin
' files with the destination list after each removal. The radio buttons and editors at the end
' switch the document between internal generation and externally supplied PDFs.
Imports tsl5
Imports tsl5.Extensiones
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports bdCOASVD
Imports tsWPF
Imports Documentos = bdCOASVD.Documentos
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid.DragDrop
Imports DevExpress.Xpf.Grid
Imports Origen = PelroNix.ExploradorOrigen

Partial Public Class ucDocumento
    Inherits System.Windows.Controls.UserControl
    Implements IApCabLin

#Region "ElementosDatos"


#End Region

#Region "Destino Arrastrar"


    Private Sub TreeListDragDropManager_Drop(sender As Object, e As TreeListDropEventArgs)
        Try

            With e

                If e.TargetNode IsNot Nothing Then


                    'El destino es un árbol con FileSystemItemModel
                    Dim UltimoId As Integer = Estructura.Elementos.Select(Function(ed) ed.id).ToList.Max + 1
                    ' Keeps new ids at 100000 or more. If the maximum id is 57, UltimoId becomes
                    ' 100000 and the first dragged row gets 100001. If it is 150000, UltimoId is
                    ' 150001 and the first row gets 150002.
                    UltimoId = Math.Max(UltimoId, 100000)
                    For Each Arrastrado As TreeListNode In e.DraggedRows
                        UltimoId += 1
                        ' Rows that already hold a Nodo are skipped. Only file-system items become
                        ' new destination nodes.
                        If Arrastrado.Content.GetType() Is GetType(Nodo) Then
                            'El destino no puede ser un nodo de carpeta
                            'No soportamos el arrastre de carpetas al destino
                        Else
                            Dim Nodo As Nodo = TryCast(e.TargetNode.Content, Nodo)

                            ' A folder target (empty NombreFichero) becomes the parent. A file
                            ' target passes on its own parent, so the new file lands beside it.
                            ' The non-sellable flag is inherited from the target or from a
                            ' description containing that text.
                            Dim NuevoNodo As New Nodo With {.idPadre = IIf(Nodo.NombreFichero = "", Nodo.id, Nodo.idPadre),
                            .NoEsSellable = Nodo.Descripcion.ToUpper.Contains("DOCUMENTOS NO SELLABLES") OrElse Nodo.Descripcion.ToUpper.Contains("DOCUMENTOS NO SELLABLES") OrElse Nodo.NoEsSellable,
                            .id = UltimoId,
                            .Descripcion = "",
                            .RutaFichero = TryCast(Arrastrado.Content, Origen.FileSystemItemModel).FullName,
                            .Tamaño = TryCast(Arrastrado.Content, Origen.FileSystemItemModel).Size,
                            .Fecha = TryCast(Arrastrado.Content, Origen.FileSystemItemModel).ModificationTime}
                            NuevoNodo.NombreFichero = System.IO.Path.GetFileName(NuevoNodo.RutaFichero)
                            If NuevoNodo.NoEsSellable Then
                                ' Propagates the flag back to the target so it is also marked as
                                ' non-sellable.
                                Nodo.NoEsSellable = True
                            End If

                            'Podemos tener varios nodos con el mismo IDPadre (ej. Varios planos)
                            Arrastrado.Content = NuevoNodo


                            ' First throws if the parent id is not in gcDestino's list. The Catch
                            ' then reports it.
                            Dim Padre As Nodo = (From it In CType(Me.gcDestino.ItemsSource, List(Of Nodo)) Where it.id = NuevoNodo.idPadre).First
                            Padre.ContieneHijos = True

                            ' Climbs the idPadre chain to the root and sets ContieneHijos on every
                            ' ancestor. The loop ends at the node whose idPadre is Nothing.
                            Do While Padre.idPadre IsNot Nothing
                                Padre = (From it In CType(Me.gcDestino.ItemsSource, List(Of Nodo)) Where it.id = Padre.idPadre).First
                                Padre.ContieneHijos = True
                            Loop
                        End If

                        'Resaltamos el origen
                        For Each Elemento In Me.tlcOrigen.SelectedItems
                            If Elemento.GetType() Is GetType(Origen.FileSystemItemModel) Then
                                Dim f = CType(Elemento, Origen.FileSystemItemModel)
                                f.Resaltar = True
                            End If
                        Next

                    Next

                Else
                    ' With no target node, the event is marked handled and nothing is converted.
                    e.Handled = True
                End If

            End With

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Walks every node of the origin tree and sets Resaltar to whether a destination Nodo has the
    ''' same path, compared case-insensitively through ToUpper. Files no longer present are
    ''' un-highlighted, not just new ones flagged. Nothing changes while gcDestino has no
    ''' ItemsSource.
    ''' </summary>
    Public Sub ResaltaFicheros()
        Dim iid = tlcOrigen.ItemsSource
        Dim od = CType(Me.gcDestino.ItemsSource, List(Of Nodo))
        If od IsNot Nothing Then
            Dim Iter = New TreeListNodeIterator(tlvOrigen.Nodes, True)

            Do While Iter.MoveNext()
                'Cada FileSystemItemModel
                'Ver si está en la lista de elementos listados
                If Iter.Current.Content.GetType() Is GetType(Origen.FileSystemItemModel) Then
                    Dim FS = CType(Iter.Current.Content, Origen.FileSystemItemModel)
                    FS.Resaltar = od.Any(Function(d) d.RutaFichero.ToUpper = FS.FullName.ToUpper)
                End If

            Loop

        End If

    End Sub

    ''' <summary>
    ''' Replaces the rows being dragged with new TreeListNodes holding copies of each file-system
    ''' item. Drop later overwrites Content on a new node rather than on a row of the origin tree.
    ''' </summary>
    Private Sub ComienzoArrastrar(sender As Object, e As TreeListStartDragEventArgs)
        Try


            With e
                'Primero limpiamos el DraggingRows
                If e.Manager.DraggingRows IsNot Nothing Then
                    If e.Manager.DraggingRows.Count > 0 Then
                        ' Copies the list first, because DraggingRows is cleared and refilled
                        ' inside the loop.
                        Dim DRows As List(Of Object) = New List(Of Object)(e.Manager.DraggingRows)
                        e.Manager.DraggingRows.Clear()

                        Dim fs As Origen.FileSystemItemModel
                        For Each Arrastrado As TreeListNode In DRows
                            ' Rows whose content is not a file-system item are not re-added, so
                            ' they drop out of the drag.
                            If Arrastrado.Content.GetType() Is GetType(Origen.FileSystemItemModel) Then
                                Dim FSAr = CType(Arrastrado.Content, Origen.FileSystemItemModel)
                                fs = New Origen.FileSystemItemModel(FSAr.Name, FSAr.ItemType, FSAr.Size, FSAr.FullName, FSAr.ModificationTime)
                                Dim tn = New TreeListNode With {.Content = fs}
                                e.Manager.DraggingRows.Add(tn)
                            End If

                        Next
                    End If
                End If

            End With

        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine(ex.Message)
        End Try
    End Sub


    Private Sub TreeListDragDropManager_DragOver(sender As Object, e As TreeListDragOverEventArgs)

        Try


            Dim View = CType(e.Manager.View, TreeListView)
            Dim node As TreeListNode = View.GetNodeByRowHandle(e.HitInfo.RowHandle)
            ' Hovering over empty space or a row without content leaves the drop state as the
            ' manager set it.
            If node Is Nothing OrElse node.Content Is Nothing Then Exit Sub
            ' Implicit conversion. Content that is not a Nodo throws, and the Catch only logs it.
            Dim ElDestino As Nodo = node.Content

            System.Diagnostics.Debug.WriteLine(e.SourceManager.ViewInfo.DropTargetType.ToString)
            Select Case e.SourceManager.ViewInfo.DropTargetType

                ' For drop types 1 and 2, dropping is refused onto any node that has an Apartado.
                Case 1, 2

                    If ElDestino.Apartado <> "" Then
                        e.AllowDrop = False
                        e.Handled = True
                    End If

                Case 4 'Todas las Columnas
                    ' Dropping onto a file row is refused.
                    If ElDestino.RutaFichero <> "" Then
                        e.AllowDrop = False
                        e.Handled = True
                        Exit Sub
                    Else
                        If node.HasChildren Then
                            'Solamente se puede soltar una carpeta de origen en una carpeta del destino con apartado
                            If node.Nodes.Where(Function(x) CType(x.Content, Nodo).Apartado <> "").Count > 0 Then
                                e.AllowDrop = False
                                e.Handled = True
                                Exit Sub
                            End If
                        End If

                    End If

                ' Every other drop type is refused.
                Case Else
                    e.AllowDrop = False
                    e.Handled = True
            End Select


        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine(ex.Message)
        End Try

    End Sub

    Private Sub Destino_StartDrag(sender As Object, e As TreeListStartDragEventArgs)
        Try


        With e
            'Primero limpiamos el DraggingRows
            If e.Manager.DraggingRows IsNot Nothing Then
                If e.Manager.DraggingRows.Count > 0 Then
                    For Each Arrastrado In e.Manager.DraggingRows
                        ' A single folder among the dragged destination rows empties the whole
                        ' set, so folders never move and neither do files dragged with them. Exit
                        ' For is needed because the collection was just modified.
                        If CType(Arrastrado.content, Nodo).NombreFichero = "" Then
                            e.Manager.DraggingRows.Clear()
                            Exit For
                        End If

                    Next

                End If
            End If

        End With
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine(ex.Message)
        End Try
    End Sub

#End Region


#Region "Destino-Origen"


    Private Sub gcDestino_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs) Handles gcDestino.SelectedItemChanged
        Dim doc = CType(apCL.DataContext, Documentos)
        ' Removal is enabled only for idEstado 2, 10 or 11, and only while the current row is a
        ' file.
        Me.btEliminaFichero.IsEnabled = (doc.idEstado = 2 Or doc.idEstado = 10 Or doc.idEstado = 11) AndAlso TryCast(Me.gcDestino.CurrentItem, Nodo)?.NombreFichero <> ""

    End Sub


    Private Sub QuitaFichero_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles btEliminaFichero.ItemClick
        If Me.gcDestino.CurrentItem Is Nothing Then Exit Sub
        If CType(Me.gcDestino.CurrentItem, Nodo).NombreFichero = "" Then Exit Sub

        ' Folder rows are never removed here, only file rows. ContieneHijos and the origin
        ' highlights are recomputed after the removal.
        Estructura.Elementos.Remove(CType(gcDestino.CurrentItem, Nodo))
        gcDestino.RefreshData()
        Me.EstableceContieneHijos()
        ResaltaFicheros()
    End Sub

    Private Sub SubeFichero_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles btSubeOrden.ItemClick
        If Me.gcDestino.CurrentItem Is Nothing Then Exit Sub
        If CType(Me.gcDestino.CurrentItem, Nodo).NombreFichero = "" Then Exit Sub
        ' IndexOf gives -1 when the row is not in Estructura.Elementos. Posición > 0 then fails
        ' and nothing moves.
        Dim Posición As Integer = Estructura.Elementos.IndexOf(CType(gcDestino.CurrentItem, Nodo))

        If Posición > 0 Then
            ' A file only swaps with a neighbouring file. With [folder(0), f1(1), f2(2)], raising
            ' f2 swaps it with f1, but raising f1 stops because index 0 is a folder.
            If Estructura.Elementos(Posición - 1).NombreFichero = "" Then Exit Sub
            Dim Actual As Nodo = Estructura.Elementos(Posición - 1)
            Estructura.Elementos(Posición - 1) = Estructura.Elementos(Posición)
            Estructura.Elementos(Posición) = Actual
            gcDestino.RefreshData()
        End If
    End Sub


    Private Sub BajaFichero_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles btBajaOrden.ItemClick

        If Me.gcDestino.CurrentItem Is Nothing Then Exit Sub
        If CType(Me.gcDestino.CurrentItem, Nodo).NombreFichero = "" Then Exit Sub
        Dim Posición As Integer = Estructura.Elementos.IndexOf(CType(gcDestino.CurrentItem, Nodo))

        ' Mirror of SubeFichero: swaps with the next element, unless that element is a folder or
        ' the row is already last.
        If Posición < Estructura.Elementos.Count - 1 Then
            If Estructura.Elementos(Posición + 1).NombreFichero = "" Then Exit Sub
            Dim Actual As Nodo = Estructura.Elementos(Posición + 1)
            Estructura.Elementos(Posición + 1) = Estructura.Elementos(Posición)
            Estructura.Elementos(Posición) = Actual
            gcDestino.RefreshData()
        End If

    End Sub


    Private Sub LimpiarDestino_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles btLimpiaDestino.ItemClick
        ' Walks backwards so each removal only shifts indexes already visited. Folder rows are
        ' kept and every file row is removed.
        For indx As Integer = Estructura.Elementos.Count - 1 To 0 Step -1
            If Estructura.Elementos(indx).NombreFichero <> "" Then
                Estructura.Elementos.Remove(Estructura.Elementos(indx))
                Me.EstableceContieneHijos()
                ResaltaFicheros()
            End If
        Next

        gcDestino.RefreshData()
    End Sub
#End Region


#Region "Generacion PDF"


    Private Sub GeneraPDF_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles btGeneraUnicoPDF.ItemClick

        Try

            Dim FicheroPDF, FicheroDocumentosAdjuntos As String

            ' GeneraPDF asks about viewing the results. The document is then saved with both flags
            ' True.
            GeneraPDF(True, FicheroPDF, FicheroDocumentosAdjuntos)

            apCL.Guardar(sender, e, True, True)


        Catch ex As Exception
            ' Exceptions matching the PROCESO_CANCELADO.* pattern end silently. Any other
            ' exception is shown to the user.
            If Not PKICOAS.TSException.Es(ex, "PROCESO_CANCELADO.*", PKICOAS.TSException.ModoBusquedaEnum.ExpresionRegular) Then
                DxMessageBox.Show(ex.Message, "Atención")

            End If
        End Try

    End Sub

    ''' <summary>
    ''' Genera el PDF para firmar, podría estar en documentoPDF, pero dada la cara del progreso y la existencia de una barra de estado, la ponemos aquí
    ''' </summary>
    Public Sub GeneraPDF(PreguntarVisualizacion As Boolean, ByRef FicheroPDFPrincipal As String, ByRef FicheroPDFDocumentacionAdjunta As String)
        Try

            ' Cleared first, so the attachment output is empty unless an attachment is actually
            ' produced below.
            FicheroPDFDocumentacionAdjunta = ""

            ' Generation runs only when this Guardar call returns False. Otherwise
            ' FicheroPDFPrincipal keeps the caller's value.
            If Not apCL.Guardar(Nothing, Nothing, False, False) Then
                Dim d = CType(apCL.DataContext, Documentos)

                ' DocumentoGeneradoExternamenteAdjunto is nullable. A True flag with an empty
                ' attachment path is reset to False before generating.
                If (d.DocumentoGeneradoExternamenteAdjunto AndAlso d.DocumentoExternoAdjunto = "" AndAlso d.DocumentoGeneradoExternamenteAdjunto IsNot Nothing) Then
                    d.DocumentoGeneradoExternamenteAdjunto = False
                End If

                'Si tiene algún valor, en PKI ha servido y sirve para mandar a publicar a transfer el fichero generado, una vez verificado el correcto visado
                Dim FicheroPDF As String = cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & d.idDocumento.ToString & ".pdf"
                Dim FicheroDocumentosAdjuntosFinales As String = cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & d.idDocumento.ToString & "_DA.pdf"

                Try
                    ' Previous outputs are deleted first. A locked file surfaces as a readable
                    ' message instead of failing later in the copy or generation.
                    If System.IO.File.Exists(FicheroPDF) Then
                        System.IO.File.Delete(FicheroPDF)
                    End If
                Catch ex As Exception
                    'cuando se usa 1 firma, puede abrirse en signer y entorpecer la regeneración del pdf
                    Throw New Exception("No se ha podido eliminar el documento anterior, probablemente porque está abierto. Ciérrelo y vuélvalo a intentar.")
                End Try

                Try
                    If System.IO.File.Exists(FicheroDocumentosAdjuntosFinales) Then
                        System.IO.File.Delete(FicheroDocumentosAdjuntosFinales)
                    End If
                Catch ex As Exception
                    Throw New Exception("No se ha podido eliminar el documento adjunto anterior, probablemente porque está abierto. Ciérrelo y vuélvalo a intentar.")
                End Try

                'Es el caso de los documentos generados externamente, en que en el momento de volver a generar el pdf, eliminanos el registro anterior
                'para que se creen uno sobre el fichero que se acaba de generar
                If d.NRL.NothingAVacio <> "" AndAlso d.FicherosColegiados.Count > 0 Then
                    ' Runs only when the document has an NRL and at least one FicherosColegiados
                    ' record. The default names are then replaced by NRL-based ones.
                    EnlacePKI.GenerarRegistroFicheroAFirmar(d, bd)
                    ' The name is built after GenerarRegistroFicheroAFirmar runs, from the
                    ' FicherosColegiados record with the highest NumeroFichero after that call. A
                    ' NumeroFichero of 7 gives <NRL>_007.pdf and <NRL>_007_DA.pdf. PadLeft never
                    ' truncates, so 1234 stays 1234.
                    Dim nombreBase As String = d.NRL & "_" & d.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last.NumeroFichero.ToString.PadLeft(3, "0"c)

                    FicheroPDF = cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & nombreBase & ".pdf"
                    FicheroDocumentosAdjuntosFinales = cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & nombreBase & "_DA.pdf"
                    ' These deletions have no wrapper, so a locked file raises the raw IO
                    ' exception to the outer Catch.
                    If System.IO.File.Exists(FicheroPDF) Then
                        System.IO.File.Delete(FicheroPDF)
                    End If
                    If System.IO.File.Exists(FicheroDocumentosAdjuntosFinales) Then
                        System.IO.File.Delete(FicheroDocumentosAdjuntosFinales)
                    End If
                End If

                If rbHerramientaSolderel.IsChecked Then
                    ' Internal tool: CreadorPDF builds both files from Estructura. Any exception
                    ' it records in ex is rethrown here.
                    Dim cpdf = New CreadorPDF(Estructura, FicheroPDF, FicheroDocumentosAdjuntosFinales, d)
                    cpdf.Iniciar()
                    If cpdf.ex IsNot Nothing Then
                        Throw cpdf.ex
                    End If

                    ' The attachment path is returned only if the generator actually wrote that
                    ' file.
                    If IO.File.Exists(FicheroDocumentosAdjuntosFinales) Then
                        FicheroPDFDocumentacionAdjunta = FicheroDocumentosAdjuntosFinales
                    End If
                Else
                    'Si se ha realizado externamente el .pdf, tenemos que indicar la ruta en el Documento
                    If d.DocumentoExterno Is Nothing OrElse d.DocumentoExterno = "" Then
                        Throw New Exception("Especifique antes el documento pdf generado externamente")
                    Else
                        'proceso el documento principal
                        System.IO.File.Copy(d.DocumentoExterno, FicheroPDF)

                        ' With an existing attachment and an urgent request, the attachment and a
                        ' freshly generated urgent-request PDF are merged into the _DA file.
                        ' Otherwise the attachment is copied as is.
                        If (d.DocumentoGeneradoExternamenteAdjunto AndAlso IO.File.Exists(d.DocumentoExternoAdjunto) AndAlso d.DocumentoGeneradoExternamenteAdjunto IsNot Nothing) Then
                            'Si hay de Visado urgente generamos el PDF de solicitud de visado urgente para juntar los dos ficheros pdf en el fichero final pdf
                            If d.VisadoUrgente Then
                                Dim pdfFicheroUrgencia As String = tsl5.Utilidades.ObtieneDirectorioAleatorio() & "\Solicitud Visado Urgente.pdf"
                                GeneraPDFVisadoUrgente(d, pdfFicheroUrgencia)
                                TSpdfUtils.pdf.UnePdfs({d.DocumentoExternoAdjunto, pdfFicheroUrgencia}, FicheroDocumentosAdjuntosFinales, True, True, Nothing, True)
                            Else
                                System.IO.File.Copy(d.DocumentoExternoAdjunto, FicheroDocumentosAdjuntosFinales)
                            End If

                            FicheroPDFDocumentacionAdjunta = FicheroDocumentosAdjuntosFinales
                        Else
                            'sin documentacion original + visado urgente del OT
                            If d.VisadoUrgente Then
                                ' Without an external attachment, an urgent request alone becomes
                                ' the _DA file.
                                GeneraPDFVisadoUrgente(d, FicheroDocumentosAdjuntosFinales)
                                FicheroPDFDocumentacionAdjunta = FicheroDocumentosAdjuntosFinales
                            End If
                        End If
                    End If
                End If

                If PreguntarVisualizacion Then
                    If DxMessageBox.Show("¿Desea Visualizar el archivo generado?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                        Process.Start(FicheroPDF)
                    End If
                End If

                If PreguntarVisualizacion Then
                    If System.IO.File.Exists(FicheroDocumentosAdjuntosFinales) Then
                        ' The question wording depends on whether the document type code ends with
                        ' the final-works certificate text.
                        Dim mensaje = If(d.TiposDocumentos.Codigo.EndsWith("CERTIFICADO FINAL DE OBRAS"), "¿Desea Visualizar la Documentación de Seguimiento de Obra?", "¿Desea Visualizar la documentación no sellable?")

                        If DxMessageBox.Show(mensaje, "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                            Process.Start(FicheroDocumentosAdjuntosFinales)
                        End If
                    End If
                End If

                ' Set only after every step succeeded.
                FicheroPDFPrincipal = FicheroPDF


            End If

        Catch ex As Exception
            ' Any failure clears the attachment output before rethrowing to the caller.
            FicheroPDFDocumentacionAdjunta = ""
            Throw ex
        End Try

    End Sub

#End Region


#Region "Documento Generado Externamente"


    Private Sub beDocumentoExterno_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        Dim doc = CType(apCL.DataContext, Documentos)
        If doc IsNot Nothing Then
            ' The flag is True exactly when the editor holds a non-empty value.
            doc.DocumentoGeneradoExternamente = If(e.NewValue Is Nothing OrElse e.NewValue.ToString = "", False, True)
        End If
    End Sub


    Private Sub rbHerramientaSolderel_Checked(sender As Object, e As RoutedEventArgs)
        Try

            ' Checked fires while the XAML is still loading, because IsChecked is True before
            ' gHerramientaSOLDEREL is created. That first call must do nothing.
            If gHerramientaSOLDEREL Is Nothing Then Exit Sub

            ' Internal generation enables its panel and disables the external-documents panel. It
            ' also clears both external paths and their flags.
            gHerramientaSOLDEREL.IsEnabled = True
            Me.lcDocumentosExternos.IsEnabled = False
            rbHerramientaExterna.IsChecked = False
            Dim doc = CType(apCL.DataContext, Documentos)
            doc.DocumentoExterno = ""
            doc.DocumentoExternoAdjunto = ""
            doc.DocumentoGeneradoExternamente = False
            doc.DocumentoGeneradoExternamenteAdjunto = False

        Catch ex As Exception

        End Try

    End Sub

    Private Sub rbHerramientaExterna_Checked(sender As Object, e As RoutedEventArgs)
        Try

            ' Reverses the panels and marks the document as externally generated. Exceptions in
            ' both handlers are swallowed.
            gHerramientaSOLDEREL.IsEnabled = False
            Me.lcDocumentosExternos.IsEnabled = True
            rbHerramientaSolderel.IsEnabled = True
            Dim doc = CType(apCL.DataContext, Documentos)
            doc.DocumentoGeneradoExternamente = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub beDocumentoExternoAdjunto_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        Dim doc = CType(apCL.DataContext, Documentos)
        ' Flags an external attachment whenever the editor holds a non-empty value.
        doc.DocumentoGeneradoExternamenteAdjunto = e.NewValue IsNot Nothing AndAlso e.NewValue <> ""
    End Sub

#End Region

    ''' <summary>
    ''' The interface member is implemented with an empty body, so calling it does nothing here.
    ''' </summary>
    Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares

    End Sub

End Class
