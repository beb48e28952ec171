' Stand-in for the DevExpress WPF v23.2 controls (grid drag-and-drop extensions): TreeListDragDropManager, a behavior that drags rows between grids and tree lists.
Imports System.Collections
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Mvvm.UI.Interactivity
Imports DevExpress.Xpf.Core

Namespace DevExpress.Xpf.Grid.DragDrop

    Public Class DragDropViewInfo
        Public Property DropTargetType As DropTargetType
    End Class

    Public Class DragDropHitInfo
        Public Sub New(rowHandle As Integer)
            Me.RowHandle = rowHandle
        End Sub
        Public ReadOnly Property RowHandle As Integer
    End Class

    Public Class TreeListStartDragEventArgs
        Inherits EventArgs
        Public Sub New(manager As TreeListDragDropManager)
            Me.Manager = manager
        End Sub
        Public ReadOnly Property Manager As TreeListDragDropManager
    End Class
    Public Delegate Sub TreeListStartDragEventHandler(sender As Object, e As TreeListStartDragEventArgs)

    Public Class TreeListDragOverEventArgs
        Inherits EventArgs
        Public Sub New(manager As TreeListDragDropManager, sourceManager As TreeListDragDropManager, hitInfo As DragDropHitInfo, allowDrop As Boolean)
            Me.Manager = manager
            Me.SourceManager = sourceManager
            Me.HitInfo = hitInfo
            Me.AllowDrop = allowDrop
        End Sub
        Public ReadOnly Property Manager As TreeListDragDropManager
        Public ReadOnly Property SourceManager As TreeListDragDropManager
        Public ReadOnly Property HitInfo As DragDropHitInfo
        Public Property AllowDrop As Boolean
        Public Property Handled As Boolean
    End Class
    Public Delegate Sub TreeListDragOverEventHandler(sender As Object, e As TreeListDragOverEventArgs)

    Public Class TreeListDropEventArgs
        Inherits EventArgs
        Public Sub New(targetNode As TreeListNode, draggedRows As IList)
            Me.TargetNode = targetNode
            Me.DraggedRows = draggedRows
        End Sub
        Public ReadOnly Property TargetNode As TreeListNode
        Public ReadOnly Property DraggedRows As IList
        Public Property Handled As Boolean
    End Class
    Public Delegate Sub TreeListDropEventHandler(sender As Object, e As TreeListDropEventArgs)

    ''' <summary>
    ''' Arrastra las filas (nodos) seleccionadas de su control a otro control con gestor.
    ''' Sin Handled, la suelta inserta las filas en el ItemsSource de destino (y las quita del
    ''' de origen); dentro del mismo árbol las mueve y les cambia el padre.
    ''' </summary>
    Public Class TreeListDragDropManager
        Inherits Behavior(Of DataControlBase)

        Private _inicio As Point?

        Public Property AllowDrag As Boolean = True
        Public Property AllowDrop As Boolean = True
        Public ReadOnly Property DraggingRows As IList = New List(Of Object)
        Public ReadOnly Property ViewInfo As New DragDropViewInfo

        Public ReadOnly Property View As DataViewBase
            Get
                Return If(AssociatedObject Is Nothing, Nothing, CType(AssociatedObject.GetValue(DataControlBase.ViewProperty), DataViewBase))
            End Get
        End Property

        Public Event StartDrag As TreeListStartDragEventHandler
        Public Event DragOver As TreeListDragOverEventHandler
        Public Event Drop As TreeListDropEventHandler

        Protected Overrides Sub OnAttached()
            Dim c = AssociatedObject
            c.AllowDrop = AllowDrop
            AddHandler c.PreviewMouseLeftButtonDown, AddressOf RatonPulsado
            AddHandler c.PreviewMouseMove, AddressOf RatonMovido
            AddHandler c.DragOver, AddressOf Sobrevuela
            AddHandler c.Drop, AddressOf Suelta
        End Sub

        Protected Overrides Sub OnDetaching()
            Dim c = AssociatedObject
            RemoveHandler c.PreviewMouseLeftButtonDown, AddressOf RatonPulsado
            RemoveHandler c.PreviewMouseMove, AddressOf RatonMovido
            RemoveHandler c.DragOver, AddressOf Sobrevuela
            RemoveHandler c.Drop, AddressOf Suelta
        End Sub

        Private Sub RatonPulsado(sender As Object, e As MouseButtonEventArgs)
            _inicio = If(FilaEn(e.OriginalSource) Is Nothing, CType(Nothing, Point?), e.GetPosition(AssociatedObject))
        End Sub

        Private Sub RatonMovido(sender As Object, e As MouseEventArgs)
            If Not AllowDrag OrElse _inicio Is Nothing OrElse e.LeftButton <> MouseButtonState.Pressed Then Exit Sub
            Dim d = e.GetPosition(AssociatedObject) - _inicio.Value
            If Math.Abs(d.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso Math.Abs(d.Y) < SystemParameters.MinimumVerticalDragDistance Then Exit Sub
            _inicio = Nothing
            DraggingRows.Clear()
            For Each it In View.Rejilla.SelectedItems
                If it IsNot CollectionView.NewItemPlaceholder Then DraggingRows.Add(it)
            Next
            RaiseEvent StartDrag(Me, New TreeListStartDragEventArgs(Me))
            If DraggingRows.Count = 0 Then Exit Sub
            System.Windows.DragDrop.DoDragDrop(AssociatedObject, New DataObject(GetType(TreeListDragDropManager), Me), DragDropEffects.Move)
            ViewInfo.DropTargetType = DropTargetType.None
        End Sub

        Private Shared Function FilaEn(origen As Object) As DataGridRow
            Dim d = TryCast(origen, DependencyObject)
            ' A press or a drop counts as being on a row only when a WPF DataGridRow lies above
            ' the hit element; DevExpress grids build their rows from their own row controls
            ' rather than DataGridRow, so this lookup matches only what this stub expects.
            While d IsNot Nothing AndAlso Not TypeOf d Is DataGridRow
                d = If(TypeOf d Is Visual, VisualTreeHelper.GetParent(d), LogicalTreeHelper.GetParent(d))
            End While
            Return CType(d, DataGridRow)
        End Function

        ''' <summary>Fila bajo el ratón y posición de la suelta respecto de ella.</summary>
        Private Function Destino(e As DragEventArgs, ByRef handle As Integer) As DropTargetType
            handle = DataControlBase.InvalidRowHandle
            Dim fila = FilaEn(e.OriginalSource)
            If fila Is Nothing Then Return DropTargetType.None
            ' The row handle here is the row's index among the displayed items, and that index is
            ' what reaches DragDropHitInfo, GetNodeByRowHandle and Items in Suelta; DevExpress
            ' grids keep row handles separate from visible indices, so the two coincide only in
            ' this stub.
            handle = View.Rejilla.ItemContainerGenerator.IndexFromContainer(fila)
            If handle < 0 Then Return DropTargetType.None
            Dim y = e.GetPosition(fila).Y / Math.Max(1, fila.ActualHeight)
            If TypeOf View Is TreeListView Then
                Return If(y < 0.25, DropTargetType.InsertRowsBefore, If(y > 0.75, DropTargetType.InsertRowsAfter, DropTargetType.InsertRowsIntoNode))
            End If
            Return If(y < 0.5, DropTargetType.InsertRowsBefore, DropTargetType.InsertRowsAfter)
        End Function

        Private Sub Sobrevuela(sender As Object, e As DragEventArgs)
            Dim origen = TryCast(e.Data.GetData(GetType(TreeListDragDropManager)), TreeListDragDropManager)
            e.Handled = True
            If origen Is Nothing OrElse Not AllowDrop Then
                e.Effects = DragDropEffects.None
                Exit Sub
            End If
            Dim handle As Integer
            Dim tipo = Destino(e, handle)
            origen.ViewInfo.DropTargetType = tipo
            ViewInfo.DropTargetType = tipo
            Dim a As New TreeListDragOverEventArgs(Me, origen, New DragDropHitInfo(handle), tipo <> DropTargetType.None)
            RaiseEvent DragOver(Me, a)
            e.Effects = If(a.AllowDrop, DragDropEffects.Move, DragDropEffects.None)
        End Sub

        Private Sub Suelta(sender As Object, e As DragEventArgs)
            Dim origen = TryCast(e.Data.GetData(GetType(TreeListDragDropManager)), TreeListDragDropManager)
            If origen Is Nothing OrElse Not AllowDrop Then Exit Sub
            e.Handled = True
            Dim handle As Integer
            Dim tipo = Destino(e, handle)
            Dim arbol = TryCast(View, TreeListView)
            Dim nodo = If(arbol Is Nothing, Nothing, arbol.GetNodeByRowHandle(handle))
            Dim a As New TreeListDropEventArgs(nodo, origen.DraggingRows)
            RaiseEvent Drop(Me, a)
            If Not a.Handled AndAlso tipo <> DropTargetType.None Then Inserta(origen, a.DraggedRows, tipo, View.Rejilla.Items(handle))
            origen.ViewInfo.DropTargetType = DropTargetType.None
            ViewInfo.DropTargetType = DropTargetType.None
        End Sub

        Private Sub Inserta(origen As TreeListDragDropManager, filas As IList, tipo As DropTargetType, elementoDestino As Object)
            Dim lista = TryCast(AssociatedObject.ItemsSource, IList)
            If lista Is Nothing Then Exit Sub
            Dim arbol = TryCast(View, TreeListView)
            Dim destino = If(TypeOf elementoDestino Is TreeListNode, CType(elementoDestino, TreeListNode).Content, elementoDestino)
            Dim listaOrigen = TryCast(origen.AssociatedObject.ItemsSource, IList)
            For Each r In filas
                Dim fila = If(TypeOf r Is TreeListNode, CType(r, TreeListNode).Content, r)
                If fila Is Nothing OrElse fila Is destino Then Continue For
                Dim mover = lista.Contains(fila)
                If mover Then
                    lista.Remove(fila)
                    If arbol IsNot Nothing AndAlso Not String.IsNullOrEmpty(arbol.ParentFieldName) Then
                        EscribeCampo(fila, arbol.ParentFieldName, If(tipo = DropTargetType.InsertRowsIntoNode,
                            LeeCampo(destino, arbol.KeyFieldName), LeeCampo(destino, arbol.ParentFieldName)))
                    End If
                End If
                Dim i = lista.IndexOf(destino)
                i = If(i < 0, lista.Count, If(tipo = DropTargetType.InsertRowsBefore, i, i + 1))
                Try
                    lista.Insert(Math.Min(i, lista.Count), fila)
                Catch ex As ArgumentException
                    ' La fila no es del tipo de la lista de destino: se queda en la suya.
                    Continue For
                End Try
                If Not mover AndAlso listaOrigen IsNot Nothing AndAlso listaOrigen IsNot lista AndAlso listaOrigen.Contains(fila) Then listaOrigen.Remove(fila)
            Next
            AssociatedObject.RefreshData()
            If origen.AssociatedObject IsNot AssociatedObject Then origen.AssociatedObject.RefreshData()
        End Sub
    End Class

End Namespace
