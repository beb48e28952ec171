' Stand-in for the DevExpress WPF v23.2 controls (grid): GridControl and TreeListControl with their columns and views (TableView, TreeListView), drawn with a WPF DataGrid; tree nodes, cell data and event args.
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings

Namespace DevExpress.Data
    Public Enum UnboundColumnType
        Bound
        [Boolean]
    End Enum

    Public Enum ColumnSortOrder
        Descending
    End Enum
End Namespace

Namespace DevExpress.Xpf.Grid

    Public Enum AutoGenerateColumnsMode
        None
    End Enum

    Public Enum MultiSelectMode
        None
        Row
    End Enum

    Public Enum GridViewNavigationStyle
        Row
        Cell
    End Enum

    Public Enum NewItemRowPosition
        None
        Bottom
    End Enum

    Public Enum ShowSearchPanelMode
        Always
    End Enum

    Public Enum TreeDerivationMode
        Selfreference
        ChildNodesSelector
    End Enum

    ''' <summary>El programa compara estos valores como números (1, 2 y 4).</summary>
    Public Enum DropTargetType
        None
        InsertRowsBefore
        InsertRowsAfter
        InsertRowsIntoNode = 4
    End Enum

    ''' <summary>Da los hijos de un elemento cuando el árbol se deriva con ChildNodesSelector.</summary>
    Public Interface IChildNodesSelector
        Function SelectChildren(item As Object) As IEnumerable
    End Interface

#Region "Datos de celda y argumentos"

    Public Class RowData
        Public Sub New(row As Object)
            Me.Row = row
        End Sub
        Public ReadOnly Property Row As Object
    End Class

    ''' <summary>Datos de una celda: columna, fila y valor (DataContext de las plantillas de celda).</summary>
    Public Class GridColumnData
        Inherits DependencyObject
        Public Shared ReadOnly ValueProperty As DependencyProperty = Reg(Of Object)("Value", GetType(GridColumnData))
        Public Sub New(column As ColumnBase, row As Object, value As Object)
            Me.Column = column
            Me.RowData = New RowData(row)
            Me.Value = value
        End Sub
        Public ReadOnly Property Column As ColumnBase
        Public ReadOnly Property RowData As RowData
        Public Property Value As Object
            Get
                Return GetValue(ValueProperty)
            End Get
            Set(value As Object)
                SetValue(ValueProperty, value)
            End Set
        End Property
        ''' <summary>Nombre del campo de la columna.</summary>
        Public ReadOnly Property [Property] As String
            Get
                Return Column?.FieldName
            End Get
        End Property
    End Class

    Public Class EditGridCellData
        Inherits GridColumnData
        Public Sub New(column As ColumnBase, row As Object, value As Object)
            MyBase.New(column, row, value)
        End Sub
    End Class

    ''' <summary>
    ''' These args carry no data in this stub, so handlers must read CurrentItem. DevExpress's
    ''' CurrentItemChangedEventArgs also gives OldItem and NewItem.
    ''' </summary>
    Public Class CurrentItemChangedEventArgs
        Inherits RoutedEventArgs
    End Class
    Public Delegate Sub CurrentItemChangedEventHandler(sender As Object, e As CurrentItemChangedEventArgs)

    Public Class SelectedItemChangedEventArgs
        Inherits RoutedEventArgs
    End Class
    Public Delegate Sub SelectedItemChangedEventHandler(sender As Object, e As SelectedItemChangedEventArgs)

    ''' <summary>Petición (IsGetData) o entrega del valor de una columna no enlazada.</summary>
    Public Class GridColumnDataEventArgs
        Inherits EventArgs
        Private ReadOnly _control As DataControlBase
        Friend Sub New(control As DataControlBase, column As ColumnBase, listSourceRowIndex As Integer, isGetData As Boolean, value As Object)
            _control = control
            Me.Column = column
            Me.ListSourceRowIndex = listSourceRowIndex
            Me.IsGetData = isGetData
            Me.Value = value
        End Sub
        Public ReadOnly Property Column As ColumnBase
        Public ReadOnly Property ListSourceRowIndex As Integer
        Public ReadOnly Property IsGetData As Boolean
        Public Property Value As Object
        Public Function GetListSourceFieldValue(fieldName As String) As Object
            Return LeeCampo(_control.FilaFuente(ListSourceRowIndex), fieldName)
        End Function
    End Class
    Public Delegate Sub GridColumnDataEventHandler(sender As Object, e As GridColumnDataEventArgs)

    Public Class InitNewRowEventArgs
        Inherits RoutedEventArgs
        Public Sub New(rowHandle As Integer)
            Me.RowHandle = rowHandle
        End Sub
        Public ReadOnly Property RowHandle As Integer
    End Class
    Public Delegate Sub InitNewRowEventHandler(sender As Object, e As InitNewRowEventArgs)

    ''' <summary>
    ''' This stub gives only Row and Column. DevExpress's CellValueChangedEventArgs also gives
    ''' RowHandle, Value and OldValue.
    ''' </summary>
    Public Class CellValueChangedEventArgs
        Inherits RoutedEventArgs
        Public Sub New(row As Object, column As ColumnBase)
            Me.Row = row
            Me.Column = column
        End Sub
        Public ReadOnly Property Row As Object
        Public ReadOnly Property Column As ColumnBase
    End Class
    Public Delegate Sub CellValueChangedEventHandler(sender As Object, e As CellValueChangedEventArgs)

    Public Class GridRowValidationEventArgs
        Inherits ValidationEventArgs
        Public Sub New(value As Object, row As Object)
            MyBase.New(value)
            Me.Row = row
        End Sub
        Public ReadOnly Property Row As Object
    End Class
    Public Delegate Sub GridRowValidationEventHandler(sender As Object, e As GridRowValidationEventArgs)

    Public Class GridCellValidationEventArgs
        Inherits GridRowValidationEventArgs
        Public Sub New(value As Object, row As Object, column As ColumnBase)
            MyBase.New(value, row)
            Me.Cell = New EditGridCellData(column, row, value)
        End Sub
        Public ReadOnly Property Cell As EditGridCellData
    End Class
    Public Delegate Sub GridCellValidationEventHandler(sender As Object, e As GridCellValidationEventArgs)

#End Region

#Region "Columnas"

    ''' <summary>Columna: campo, cabecera, anchura, plantilla, ajustes del editor y edición.</summary>
    Public MustInherit Class ColumnBase
        Inherits FrameworkContentElement

        Public Shared ReadOnly CellDisplayTemplateProperty As DependencyProperty = Reg(Of DataTemplate)("CellDisplayTemplate", GetType(ColumnBase), cambio:=AddressOf Cambia)
        Public Shared ReadOnly HorizontalHeaderContentAlignmentProperty As DependencyProperty = Reg(Of HorizontalAlignment)("HorizontalHeaderContentAlignment", GetType(ColumnBase), HorizontalAlignment.Left, AddressOf Cambia)

        Private Shared Sub Cambia(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, ColumnBase).Dueño?.ColumnasCambiadas(Nothing)
        End Sub
        Friend Dueño As DataControlBase

        Public Property CellDisplayTemplate As DataTemplate
            Get
                Return CType(GetValue(CellDisplayTemplateProperty), DataTemplate)
            End Get
            Set(value As DataTemplate)
                SetValue(CellDisplayTemplateProperty, value)
            End Set
        End Property
        Public Property HorizontalHeaderContentAlignment As HorizontalAlignment
            Get
                Return CType(GetValue(HorizontalHeaderContentAlignmentProperty), HorizontalAlignment)
            End Get
            Set(value As HorizontalAlignment)
                SetValue(HorizontalHeaderContentAlignmentProperty, value)
            End Set
        End Property

        Private _visible As Boolean = True
        Private _allowEditing As DefaultBoolean = DefaultBoolean.Default
        ''' <summary>Mostrar u ocultar la columna la redibuja.</summary>
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Dueño?.ColumnasCambiadas(Nothing)
            End Set
        End Property
        Public Property AllowEditing As DefaultBoolean
            Get
                Return _allowEditing
            End Get
            Set(value As DefaultBoolean)
                _allowEditing = value
                Dueño?.ColumnasCambiadas(Nothing)
            End Set
        End Property

        Public Property FieldName As String = ""
        Public Property Header As Object
        Public Property Width As GridLength
        Public Property MinWidth As Double = 20
        Public Property MaxWidth As Double = Double.PositiveInfinity
        Public Property VisibleIndex As Integer = -1
        Public Property [ReadOnly] As Boolean
        ''' <summary>
        ''' In this stub a column with a CellTemplate is never editable (see EsEditable), and the
        ''' template is used only for display. In DevExpress the editor inside the template also
        ''' edits the cell.
        ''' </summary>
        Public Property CellTemplate As DataTemplate
        Public Property EditSettings As BaseEditSettings
        ''' <summary>Enlace del valor de la celda; si falta, se usa FieldName.</summary>
        Public Property Binding As BindingBase
        Public Property UnboundType As UnboundColumnType
        Public Property AllowMerging As Boolean
        ''' <summary>
        ''' AllowSorting, SortOrder and AllowMerging are only stored here, and the DataGrid has
        ''' column sorting turned off. Rows therefore keep their ItemsSource order and equal cells
        ''' are never merged, while DevExpress sorts by SortOrder.
        ''' </summary>
        Public Property AllowSorting As DefaultBoolean
        Public Property SortOrder As ColumnSortOrder
        Public Property FieldNameSql As String

        Friend ReadOnly Property Ruta As String
            Get
                Dim b = TryCast(Binding, System.Windows.Data.Binding)
                Return If(b IsNot Nothing AndAlso b.Path IsNot Nothing, b.Path.Path, FieldName)
            End Get
        End Property
    End Class

    Public Class GridColumn
        Inherits ColumnBase
    End Class

    Public Class TreeListColumn
        Inherits ColumnBase
    End Class

    Public Class GridColumnCollection
        Inherits ObservableCollection(Of GridColumn)
        Default Public Overloads ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                Return Me.FirstOrDefault(Function(c) c.FieldName = fieldName)
            End Get
        End Property
    End Class

    Public Class TreeListColumnCollection
        Inherits ObservableCollection(Of TreeListColumn)
    End Class

    ''' <summary>Columnas fijas declaradas en XAML por su nombre.</summary>
    Public Class GridTableViewProperties
        Public ReadOnly Property FixedColumns As New List(Of FixedColumnItem)
    End Class

    Public Class FixedColumnItem
        Public Property Name As String
    End Class

    Public NotInheritable Class LightweightCellStyle
        Private Sub New()
        End Sub
        Public Shared ReadOnly BackgroundProperty As DependencyProperty = RegAdjunta(Of Brush)("Background", GetType(LightweightCellStyle))
        Public Shared ReadOnly ForegroundProperty As DependencyProperty = RegAdjunta(Of Brush)("Foreground", GetType(LightweightCellStyle))
        Public Shared Function GetBackground(d As DependencyObject) As Brush
            Return CType(d.GetValue(BackgroundProperty), Brush)
        End Function
        Public Shared Sub SetBackground(d As DependencyObject, valor As Brush)
            d.SetValue(BackgroundProperty, valor)
        End Sub
        Public Shared Function GetForeground(d As DependencyObject) As Brush
            Return CType(d.GetValue(ForegroundProperty), Brush)
        End Function
        Public Shared Sub SetForeground(d As DependencyObject, valor As Brush)
            d.SetValue(ForegroundProperty, valor)
        End Sub
    End Class

#End Region

#Region "Controles"

    ''' <summary>Control de datos: filas de ItemsSource, fila actual y selección; lo dibuja su vista.</summary>
    Public MustInherit Class DataControlBase
        Inherits Control

        Friend Const NewItemRowHandle As Integer = -2147483647
        Friend Const InvalidRowHandle As Integer = Integer.MinValue

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = Reg(Of Object)("ItemsSource", GetType(DataControlBase), cambio:=Sub(d, e) CType(d, DataControlBase).RefreshData())
        Public Shared ReadOnly ViewProperty As DependencyProperty = Reg(Of DataViewBase)("View", GetType(DataControlBase), cambio:=Sub(d, e) CType(d, DataControlBase).VistaCambiada(CType(e.OldValue, DataViewBase), CType(e.NewValue, DataViewBase)))
        Public Shared ReadOnly CurrentItemProperty As DependencyProperty = Reg(Of Object)("CurrentItem", GetType(DataControlBase), cambio:=Sub(d, e) CType(d, DataControlBase).ActualCambiado(e.OldValue, e.NewValue), dosVias:=True)
        Public Shared ReadOnly CurrentColumnProperty As DependencyProperty = Reg(Of ColumnBase)("CurrentColumn", GetType(DataControlBase), dosVias:=True)

        Public Property ItemsSource As Object
            Get
                Return GetValue(ItemsSourceProperty)
            End Get
            Set(value As Object)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property
        Public Property CurrentItem As Object
            Get
                Return GetValue(CurrentItemProperty)
            End Get
            Set(value As Object)
                SetValue(CurrentItemProperty, value)
            End Set
        End Property
        Public Property CurrentColumn As ColumnBase
            Get
                Return CType(GetValue(CurrentColumnProperty), ColumnBase)
            End Get
            Set(value As ColumnBase)
                SetValue(CurrentColumnProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' This collection is read-only and is only refilled from the DataGrid's selection, so it
        ''' cannot be bound to another list, and adding to it selects no row. In DevExpress
        ''' SelectedItems can be bound and drives the selection.
        ''' </summary>
        Public ReadOnly Property SelectedItems As New ObservableCollection(Of Object)
        Public Property SelectionMode As MultiSelectMode
        Public Property AutoGenerateColumns As AutoGenerateColumnsMode
        ''' <summary>
        ''' AutoPopulateColumns and EnableSmartColumnsGeneration are ignored here, so only the
        ''' declared Columns are drawn. DevExpress can create columns from the data.
        ''' </summary>
        Public Property AutoPopulateColumns As Boolean
        Public Property EnableSmartColumnsGeneration As Boolean

        Public Event CurrentItemChanged As CurrentItemChangedEventHandler
        Public Event SelectedItemChanged As SelectedItemChangedEventHandler
        Public Event CustomUnboundColumnData As GridColumnDataEventHandler

        Friend MustOverride Function ColumnasBase() As IEnumerable(Of ColumnBase)
        Friend MustOverride Function CreaVistaDefecto() As DataViewBase

        Friend ReadOnly Property Vista As DataViewBase
            Get
                Dim v = CType(GetValue(ViewProperty), DataViewBase)
                If v Is Nothing Then
                    v = CreaVistaDefecto()
                    SetValue(ViewProperty, v)
                End If
                Return v
            End Get
        End Property

        Private _actualizando As Integer

        Public Sub RefreshData()
            If _actualizando = 0 AndAlso GetValue(ViewProperty) IsNot Nothing Then Vista.RefrescaDatos()
        End Sub
        ''' <summary>Muestra los valores actuales de la fila sin cerrar su edición.</summary>
        Public Sub RefreshRow(rowHandle As Integer)
            If GetValue(ViewProperty) IsNot Nothing Then Vista.RedibujaFila(rowHandle)
        End Sub
        Public Sub BeginDataUpdate()
            _actualizando += 1
        End Sub
        Public Sub EndDataUpdate()
            _actualizando = Math.Max(0, _actualizando - 1)
            RefreshData()
        End Sub

        Friend Function GetRow(rowHandle As Integer) As Object
            Return Vista.FilaDeHandle(rowHandle)
        End Function
        Public Function GetFocusedRow() As Object
            Return CurrentItem
        End Function
        Public Function GetCellValue(rowHandle As Integer, fieldName As String) As Object
            Dim col = ColumnasBase().FirstOrDefault(Function(c) c.FieldName = fieldName)
            Dim fila = GetRow(rowHandle)
            Return If(col Is Nothing, LeeCampo(fila, fieldName), Vista.ObtieneValor(col, fila))
        End Function
        Public Sub SetCellValue(rowHandle As Integer, fieldName As String, value As Object)
            Dim col = ColumnasBase().FirstOrDefault(Function(c) c.FieldName = fieldName)
            Dim fila = GetRow(rowHandle)
            If col Is Nothing Then
                EscribeCampo(fila, fieldName, value)
            Else
                Vista.EscribeValor(col, fila, value)
            End If
        End Sub

        ''' <summary>Filas de ItemsSource en su orden (el índice es el ListSourceRowIndex).</summary>
        Friend Function FilasFuente() As IList
            Dim l = TryCast(ItemsSource, IList)
            If l IsNot Nothing Then Return l
            Dim e = TryCast(ItemsSource, IEnumerable)
            Return If(e Is Nothing, New ArrayList, New ArrayList(e.Cast(Of Object).ToList))
        End Function
        Friend Function FilaFuente(indice As Integer) As Object
            Dim l = FilasFuente()
            Return If(indice >= 0 AndAlso indice < l.Count, l(indice), Nothing)
        End Function

        Friend Sub LanzaUnbound(e As GridColumnDataEventArgs)
            RaiseEvent CustomUnboundColumnData(Me, e)
        End Sub

        Private Sub ActualCambiado(anterior As Object, nuevo As Object)
            If GetValue(ViewProperty) IsNot Nothing Then Vista.Selecciona(nuevo)
            RaiseEvent CurrentItemChanged(Me, New CurrentItemChangedEventArgs)
            RaiseEvent SelectedItemChanged(Me, New SelectedItemChangedEventArgs)
        End Sub

        Friend Sub ColumnasCambiadas(nuevas As IList)
            If nuevas IsNot Nothing Then
                For Each c As ColumnBase In nuevas
                    c.Dueño = Me
                Next
            End If
            If GetValue(ViewProperty) IsNot Nothing Then Vista.ReconstruyeColumnas()
        End Sub

        Private Sub VistaCambiada(anterior As DataViewBase, nueva As DataViewBase)
            If anterior IsNot Nothing Then
                RemoveVisualChild(anterior)
                RemoveLogicalChild(anterior)
                anterior.Asocia(Nothing)
            End If
            If nueva IsNot Nothing Then
                AddLogicalChild(nueva)
                AddVisualChild(nueva)
                nueva.Asocia(Me)
            End If
            InvalidateMeasure()
        End Sub

        Protected Overrides ReadOnly Property LogicalChildren As IEnumerator
            Get
                Dim v = GetValue(ViewProperty)
                Return If(v Is Nothing, New Object() {}, New Object() {v}).GetEnumerator
            End Get
        End Property
        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return If(GetValue(ViewProperty) Is Nothing, 0, 1)
            End Get
        End Property
        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return CType(GetValue(ViewProperty), Visual)
        End Function
        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            Dim v = Vista
            v.Measure(constraint)
            Return v.DesiredSize
        End Function
        Protected Overrides Function ArrangeOverride(arrangeBounds As Size) As Size
            Vista.Arrange(New Rect(arrangeBounds))
            Return arrangeBounds
        End Function
    End Class

    <ContentProperty("Columns")>
    Public Class GridControl
        Inherits DataControlBase

        Public Sub New()
            AddHandler Columns.CollectionChanged, Sub(s, e) ColumnasCambiadas(e.NewItems)
        End Sub

        Public ReadOnly Property Columns As New GridColumnCollection
        Public Property View As DataViewBase
            Get
                Return CType(GetValue(ViewProperty), DataViewBase)
            End Get
            Set(value As DataViewBase)
                SetValue(ViewProperty, value)
            End Set
        End Property

        Friend Overrides Function ColumnasBase() As IEnumerable(Of ColumnBase)
            Return Columns
        End Function
        Friend Overrides Function CreaVistaDefecto() As DataViewBase
            Return New TableView
        End Function
    End Class

    <ContentProperty("Columns")>
    Public Class TreeListControl
        Inherits DataControlBase

        Public Sub New()
            AddHandler Columns.CollectionChanged, Sub(s, e) ColumnasCambiadas(e.NewItems)
        End Sub

        Public ReadOnly Property Columns As New TreeListColumnCollection
        Public Property View As TreeListView
            Get
                Return CType(Vista, TreeListView)
            End Get
            Set(value As TreeListView)
                SetValue(ViewProperty, value)
            End Set
        End Property
        Public Property ShowMemoToMultipleEditor As Boolean

        Friend Overrides Function ColumnasBase() As IEnumerable(Of ColumnBase)
            Return Columns
        End Function
        Friend Overrides Function CreaVistaDefecto() As DataViewBase
            Return New TreeListView
        End Function
    End Class

#End Region

#Region "Vistas"

    ''' <summary>Vista de un control de datos: dibuja las filas en un DataGrid y gestiona la edición.</summary>
    Public MustInherit Class DataViewBase
        Inherits ContentControl

        Public Shared ReadOnly AllowEditingProperty As DependencyProperty = Reg(Of Boolean)("AllowEditing", GetType(DataViewBase), True, AddressOf Reconstruye)
        Public Shared ReadOnly ShowIndicatorProperty As DependencyProperty = Reg(Of Boolean)("ShowIndicator", GetType(DataViewBase), True, AddressOf Reconstruye)
        ''' <summary>
        ''' ShowGroupPanel is only stored, and this stub draws no group panel and does no grouping.
        ''' DevExpress shows the panel by default.
        ''' </summary>
        Public Shared ReadOnly ShowGroupPanelProperty As DependencyProperty = Reg(Of Boolean)("ShowGroupPanel", GetType(DataViewBase), True)
        Public Shared ReadOnly FocusedRowHandleProperty As DependencyProperty = Reg(Of Integer)("FocusedRowHandle", GetType(DataViewBase), DataControlBase.InvalidRowHandle, Sub(d, e) CType(d, DataViewBase).HandleCambiado(CInt(e.NewValue)), dosVias:=True)

        Private Shared Sub Reconstruye(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, DataViewBase).ReconstruyeColumnas()
        End Sub

        Friend ReadOnly Rejilla As New DataGrid With {
            .AutoGenerateColumns = False, .CanUserSortColumns = False, .CanUserDeleteRows = False,
            .SelectionUnit = DataGridSelectionUnit.FullRow, .GridLinesVisibility = DataGridGridLinesVisibility.All}
        Private _control As DataControlBase
        Friend Sincronizando As Boolean
        Private _filaNueva As Object
        Private _columnaActiva As ColumnBase

        Public Sub New()
            Content = Rejilla
            AddHandler Rejilla.SelectionChanged, AddressOf SeleccionRejilla
            AddHandler Rejilla.InitializingNewItem, AddressOf NuevaFila
            AddHandler Rejilla.RowEditEnding, AddressOf FinEdicionFila
            AddHandler Rejilla.ContextMenuOpening, AddressOf AbreMenu
            AddHandler Rejilla.CurrentCellChanged, Sub()
                                                      Dim c = TryCast(Rejilla.CurrentCell.Column, ColumnaRejilla)
                                                      If c IsNot Nothing AndAlso _control IsNot Nothing Then _control.CurrentColumn = c.Columna
                                                  End Sub
        End Sub

        Public ReadOnly Property DataControl As DataControlBase
            Get
                Return _control
            End Get
        End Property
        Public Property AllowEditing As Boolean
            Get
                Return CBool(GetValue(AllowEditingProperty))
            End Get
            Set(value As Boolean)
                SetValue(AllowEditingProperty, value)
            End Set
        End Property
        Public Property ShowIndicator As Boolean
            Get
                Return CBool(GetValue(ShowIndicatorProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowIndicatorProperty, value)
            End Set
        End Property
        Public Property ShowGroupPanel As Boolean
            Get
                Return CBool(GetValue(ShowGroupPanelProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowGroupPanelProperty, value)
            End Set
        End Property
        Public Property FocusedRowHandle As Integer
            Get
                Return CInt(GetValue(FocusedRowHandleProperty))
            End Get
            Set(value As Integer)
                SetValue(FocusedRowHandleProperty, value)
            End Set
        End Property
        Public Property AutoWidth As Boolean
        ''' <summary>
        ''' NavigationStyle, ShowSearchPanelMode, SearchPanelVisibility, AllowPerPixelScrolling and
        ''' FocusedRowStyle are only stored in this stub. With Row navigation, cells can still be
        ''' focused and edited, and no search panel or focused-row style appears, unlike DevExpress.
        ''' </summary>
        Public Property NavigationStyle As GridViewNavigationStyle = GridViewNavigationStyle.Cell
        Public Property ShowSearchPanelMode As ShowSearchPanelMode
        Public Property SearchPanelVisibility As Visibility = Visibility.Collapsed
        Public Property AllowPerPixelScrolling As Boolean
        Public Property FocusedRowStyle As Style
        ''' <summary>Elementos de barra que forman el menú contextual de las celdas.</summary>
        Public ReadOnly Property RowCellMenuCustomizations As New ObservableCollection(Of Object)

        ''' <summary>Editor de la celda en edición, o Nothing.</summary>
        Public Property ActiveEditor As BaseEdit

        Public Event InitNewRow As InitNewRowEventHandler
        Public Event ValidateRow As GridRowValidationEventHandler
        Public Event ValidateCell As GridCellValidationEventHandler
        Public Event CellValueChanged As CellValueChangedEventHandler

        Public Sub PostEditor()
            If ActiveEditor IsNot Nothing AndAlso _columnaActiva IsNot Nothing Then GuardaEditor(_columnaActiva, ActiveEditor)
        End Sub
        Public Sub CloseEditor()
            Rejilla.CommitEdit(DataGridEditingUnit.Cell, True)
            ActiveEditor = Nothing
        End Sub
        Public Function CommitEditing() As Boolean
            Return Rejilla.CommitEdit(DataGridEditingUnit.Row, True)
        End Function

        Friend Sub Asocia(c As DataControlBase)
            _control = c
            If c Is Nothing Then Exit Sub
            ReconstruyeColumnas()
            RefrescaDatos()
        End Sub

        ' Filas que muestra el DataGrid y su relación con las filas de datos.
        Friend MustOverride Function FilasVista() As IEnumerable
        Friend Overridable Function Desenvuelve(elemento As Object) As Object
            Return elemento
        End Function
        Friend Overridable Function Envuelve(fila As Object) As Object
            Return fila
        End Function
        Friend Overridable Sub PreparaFilas()
        End Sub

        Friend Function FilaDeHandle(h As Integer) As Object
            If h = DataControlBase.NewItemRowHandle Then Return _filaNueva
            If h < 0 OrElse h >= Rejilla.Items.Count Then Return Nothing
            Dim it = Rejilla.Items(h)
            Return If(it Is CollectionView.NewItemPlaceholder, Nothing, Desenvuelve(it))
        End Function

        Friend Sub RefrescaDatos()
            If _control Is Nothing Then Exit Sub
            If Not Rejilla.CommitEdit(DataGridEditingUnit.Row, True) Then Rejilla.CancelEdit(DataGridEditingUnit.Row)
            Dim actual = _control.CurrentItem
            Dim indice = FocusedRowHandle
            Sincronizando = True
            PreparaFilas()
            Dim filas = FilasVista()
            If Rejilla.ItemsSource IsNot filas Then
                Rejilla.ItemsSource = filas
            Else
                Rejilla.Items.Refresh()
            End If
            Sincronizando = False
            Selecciona(actual)
            ' Si la fila actual ya no está, pasa a la que ocupa su lugar.
            If actual IsNot Nothing AndAlso Rejilla.SelectedItem Is Nothing Then
                Dim n = Rejilla.Items.Count - If(Rejilla.CanUserAddRows, 1, 0)
                _control.CurrentItem = If(n > 0, FilaDeHandle(Math.Max(0, Math.Min(indice, n - 1))), Nothing)
            End If
        End Sub

        Friend Sub RedibujaFila(h As Integer)
            If h < 0 Then Exit Sub
            Dim fila = TryCast(Rejilla.ItemContainerGenerator.ContainerFromIndex(h), DataGridRow)
            If fila Is Nothing Then Exit Sub
            For Each c In Rejilla.Columns.OfType(Of ColumnaRejilla)
                c.Redibuja(fila)
            Next
        End Sub

        Friend Sub ReconstruyeColumnas()
            If _control Is Nothing Then Exit Sub
            Rejilla.Columns.Clear()
            Rejilla.HeadersVisibility = If(ShowIndicator, DataGridHeadersVisibility.All, DataGridHeadersVisibility.Column)
            Rejilla.SelectionMode = If(_control.SelectionMode = MultiSelectMode.None, DataGridSelectionMode.Single, DataGridSelectionMode.Extended)
            Rejilla.CanUserAddRows = AllowEditing AndAlso TypeOf Me Is TableView AndAlso CType(Me, TableView).NewItemRowPosition <> NewItemRowPosition.None
            Dim cols = _control.ColumnasBase().Where(Function(c) c.Visible).Select(Function(c, i) New With {c, i}).
                OrderBy(Function(x) If(x.c.VisibleIndex < 0, Integer.MaxValue, x.c.VisibleIndex)).ThenBy(Function(x) x.i).Select(Function(x) x.c).ToList
            If TypeOf Me Is TableView AndAlso CType(Me, TableView).ShowCheckboxSelectorColumn Then Rejilla.Columns.Add(ColumnaSeleccion())
            For Each c In cols
                Rejilla.Columns.Add(New ColumnaRejilla(c, Me, c Is cols.First))
            Next
        End Sub

        Private Shared Function ColumnaSeleccion() As DataGridTemplateColumn
            Dim cb As New FrameworkElementFactory(GetType(CheckBox))
            cb.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
            cb.SetBinding(ToggleButton.IsCheckedProperty, New Binding("IsSelected") With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(DataGridRow), 1), .Mode = BindingMode.TwoWay})
            Return New DataGridTemplateColumn With {.CellTemplate = New DataTemplate With {.VisualTree = cb}, .Width = DataGridLength.SizeToCells}
        End Function

        Friend Function EsEditable(c As ColumnBase) As Boolean
            Return Not c.ReadOnly AndAlso c.CellTemplate Is Nothing AndAlso (c.AllowEditing = DefaultBoolean.True OrElse (c.AllowEditing = DefaultBoolean.Default AndAlso AllowEditing))
        End Function

        Friend Function ObtieneValor(c As ColumnBase, fila As Object) As Object
            If fila Is Nothing Then Return Nothing
            If c.UnboundType <> UnboundColumnType.Bound AndAlso _control IsNot Nothing Then
                Dim e As New GridColumnDataEventArgs(_control, c, _control.FilasFuente().IndexOf(fila), True, Nothing)
                _control.LanzaUnbound(e)
                Return e.Value
            End If
            Return LeeCampo(fila, c.Ruta)
        End Function

        Friend Sub EscribeValor(c As ColumnBase, fila As Object, valor As Object)
            If fila Is Nothing Then Exit Sub
            If c.UnboundType <> UnboundColumnType.Bound AndAlso _control IsNot Nothing Then
                _control.LanzaUnbound(New GridColumnDataEventArgs(_control, c, _control.FilasFuente().IndexOf(fila), False, valor))
            Else
                EscribeCampo(fila, c.Ruta, valor)
            End If
        End Sub

        ''' <summary>Valida y escribe en la fila el valor de un editor de celda.</summary>
        Friend Function GuardaEditor(c As ColumnBase, ed As BaseEdit) As Boolean
            Dim fila = ed.Tag
            Dim valor = ed.EditValue
            Dim anterior = ObtieneValor(c, fila)
            Dim v As New GridCellValidationEventArgs(valor, fila, c)
            RaiseEvent ValidateCell(Me, v)
            If Not v.IsValid Then
                ' As with the editors, a failed cell validation shows only as the editor's ToolTip
                ' in this stub. DevExpress marks the cell with an error icon.
                ed.ToolTip = v.ErrorContent
                Return False
            End If
            ' Un valor que no se convierte al tipo del campo deja el editor abierto y marcado.
            Try
                EscribeValor(c, fila, valor)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                ed.ToolTip = ex.Message
                Return False
            End Try
            If Not Equals(anterior, valor) Then RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(fila, c))
            Return True
        End Function

        ''' <summary>Crea el elemento de una celda (edición: el editor de sus ajustes).</summary>
        Friend Function CreaCelda(c As ColumnBase, elemento As Object, edicion As Boolean, primera As Boolean) As FrameworkElement
            If elemento Is CollectionView.NewItemPlaceholder Then Return New TextBlock
            Dim fila = Desenvuelve(elemento)
            Dim valor = ObtieneValor(c, fila)
            If edicion AndAlso EsEditable(c) Then
                Dim ed = If(c.EditSettings?.CreaEditor(), New TextEdit)
                ed.EditValue = valor
                ed.Tag = fila
                ActiveEditor = ed
                _columnaActiva = c
                Return ed
            End If
            ' Con una lista de valores se muestra el DisplayMember del elemento que tiene ese valor.
            Dim cbs = TryCast(c.EditSettings, ComboBoxEditSettings)
            If cbs IsNot Nothing AndAlso cbs.ItemsSource IsNot Nothing Then
                Dim el = cbs.ItemsSource.Cast(Of Object).FirstOrDefault(Function(x) Equals(If(String.IsNullOrEmpty(cbs.ValueMember), x, LeeCampo(x, cbs.ValueMember)), valor))
                If el IsNot Nothing Then valor = If(String.IsNullOrEmpty(cbs.DisplayMember), el, LeeCampo(el, cbs.DisplayMember))
            End If
            Dim celda As FrameworkElement
            Dim plantilla = If(c.CellTemplate, c.CellDisplayTemplate)
            If plantilla IsNot Nothing Then
                celda = New ContentPresenter With {.Content = New EditGridCellData(c, fila, valor), .ContentTemplate = plantilla}
            ElseIf TypeOf valor Is Boolean Then
                celda = New CheckBox With {.IsChecked = CBool(valor), .IsHitTestVisible = False, .HorizontalAlignment = HorizontalAlignment.Center}
            Else
                Dim tb As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(2, 0, 2, 0)}
                If c.EditSettings IsNot Nothing Then tb.HorizontalAlignment = c.EditSettings.HorizontalContentAlignment
                If c.UnboundType = UnboundColumnType.Bound AndAlso cbs Is Nothing AndAlso Not String.IsNullOrEmpty(c.Ruta) Then
                    tb.SetBinding(TextBlock.TextProperty, New Binding(c.Ruta) With {.Source = fila, .Mode = BindingMode.OneWay})
                Else
                    tb.Text = If(valor Is Nothing, "", valor.ToString)
                End If
                celda = tb
            End If
            Dim be = TryCast(c.EditSettings, ButtonEditSettings)
            If be IsNot Nothing AndAlso Not TypeOf be Is ComboBoxEditSettings Then
                Dim panel As New DockPanel
                For Each b In ButtonInfo.CreaBotones(be.Buttons, be.ConBotonDefecto, Sub() be.PulsaDefecto(If(CObj(ActiveEditor), be)), Sub() EditaCelda(elemento, c))
                    DockPanel.SetDock(b, Dock.Right)
                    panel.Children.Add(b)
                Next
                panel.Children.Add(celda)
                celda = panel
            End If
            If primera Then celda = DecoraPrimeraCelda(elemento, celda)
            AddHandler celda.PreviewMouseLeftButtonDown, Sub() Enfoca(elemento, c)
            Return celda
        End Function

        Friend Overridable Function DecoraPrimeraCelda(elemento As Object, celda As FrameworkElement) As FrameworkElement
            Return celda
        End Function

        Private Sub Enfoca(elemento As Object, c As ColumnBase)
            If Rejilla.SelectedItem IsNot elemento Then Rejilla.SelectedItem = elemento
            If _control IsNot Nothing Then _control.CurrentColumn = c
        End Sub

        Private Sub EditaCelda(elemento As Object, c As ColumnBase)
            Enfoca(elemento, c)
            If Not EsEditable(c) Then Exit Sub
            Dim col = Rejilla.Columns.OfType(Of ColumnaRejilla).FirstOrDefault(Function(x) x.Columna Is c)
            If col Is Nothing Then Exit Sub
            Rejilla.CurrentCell = New DataGridCellInfo(elemento, col)
            Rejilla.BeginEdit()
        End Sub

        ''' <summary>Lleva a la rejilla la fila actual del control.</summary>
        Friend Sub Selecciona(fila As Object)
            If Sincronizando Then Exit Sub
            Sincronizando = True
            Dim it = If(fila Is Nothing, Nothing, Envuelve(fila))
            Rejilla.SelectedItem = it
            If it IsNot Nothing Then Rejilla.ScrollIntoView(it)
            FocusedRowHandle = If(Rejilla.SelectedItem Is Nothing, DataControlBase.InvalidRowHandle, Rejilla.Items.IndexOf(Rejilla.SelectedItem))
            Sincronizando = False
        End Sub

        Private Sub HandleCambiado(h As Integer)
            If Sincronizando OrElse _control Is Nothing Then Exit Sub
            _control.CurrentItem = FilaDeHandle(h)
        End Sub

        Private Sub SeleccionRejilla(sender As Object, e As SelectionChangedEventArgs)
            If _control Is Nothing OrElse e.OriginalSource IsNot Rejilla Then Exit Sub
            _control.SelectedItems.Clear()
            For Each it In Rejilla.SelectedItems
                If it IsNot CollectionView.NewItemPlaceholder Then _control.SelectedItems.Add(Desenvuelve(it))
            Next
            If Sincronizando Then Exit Sub
            Dim sel = Rejilla.SelectedItem
            Sincronizando = True
            FocusedRowHandle = If(sel Is Nothing, DataControlBase.InvalidRowHandle, Rejilla.Items.IndexOf(sel))
            _control.CurrentItem = If(sel Is Nothing OrElse sel Is CollectionView.NewItemPlaceholder, Nothing, Desenvuelve(sel))
            Sincronizando = False
        End Sub

        Private Sub NuevaFila(sender As Object, e As InitializingNewItemEventArgs)
            _filaNueva = e.NewItem
            RaiseEvent InitNewRow(Me, New InitNewRowEventArgs(DataControlBase.NewItemRowHandle))
        End Sub

        Private Sub FinEdicionFila(sender As Object, e As DataGridRowEditEndingEventArgs)
            If e.EditAction <> DataGridEditAction.Commit Then
                _filaNueva = Nothing
                Exit Sub
            End If
            Dim fila = Desenvuelve(e.Row.Item)
            Dim v As New GridRowValidationEventArgs(fila, fila)
            RaiseEvent ValidateRow(Me, v)
            e.Cancel = Not v.IsValid
            e.Row.ToolTip = If(v.IsValid, Nothing, v.ErrorContent)
            If v.IsValid Then _filaNueva = Nothing
        End Sub

        Private Sub AbreMenu(sender As Object, e As ContextMenuEventArgs)
            Dim menu As New ContextMenu With {.PlacementTarget = Rejilla}
            ' Only flat BarItems become entries here, and the menu opens for a right-click
            ' anywhere in the DataGrid, headers included. DevExpress shows
            ' RowCellMenuCustomizations only in the cell menu.
            For Each it In RowCellMenuCustomizations.OfType(Of BarItem)()
                If TypeOf it Is BarItemSeparator Then
                    menu.Items.Add(New Separator)
                    Continue For
                End If
                Dim mi As New MenuItem With {.Header = it.Content, .ToolTip = it.Hint, .IsEnabled = it.IsEnabled, .Icon = If(it.Glyph Is Nothing, Nothing, New Image With {.Source = it.Glyph, .MaxHeight = 16})}
                Dim elemento = it
                AddHandler mi.Click, Sub() elemento.OnItemClick()
                menu.Items.Add(mi)
            Next
            e.Handled = menu.Items.Count > 0
            menu.IsOpen = e.Handled
        End Sub
    End Class

    Public Class TableView
        Inherits DataViewBase

        Public Shared ReadOnly ShowCheckboxSelectorColumnProperty As DependencyProperty = Reg(Of Boolean)("ShowCheckboxSelectorColumn", GetType(TableView), cambio:=Sub(d, e) CType(d, TableView).ReconstruyeColumnas())
        Public Shared ReadOnly CopyingCellsToClipboardProperty As DependencyProperty = Reg(Of Boolean)("CopyingCellsToClipboard", GetType(TableView), True)

        Public Property ShowCheckboxSelectorColumn As Boolean
            Get
                Return CBool(GetValue(ShowCheckboxSelectorColumnProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowCheckboxSelectorColumnProperty, value)
            End Set
        End Property
        Public Property CopyingCellsToClipboard As Boolean
            Get
                Return CBool(GetValue(CopyingCellsToClipboardProperty))
            End Get
            Set(value As Boolean)
                SetValue(CopyingCellsToClipboardProperty, value)
            End Set
        End Property
        Public Property NewItemRowPosition As NewItemRowPosition
        ''' <summary>
        ''' ShowGroupedColumns, ShowTotalSummary, ShowAutoFilterRow and FadeSelectionOnLostFocus are
        ''' only stored here. No summary footer or auto-filter row is drawn, unlike DevExpress.
        ''' </summary>
        Public Property ShowGroupedColumns As Boolean
        Public Property ShowTotalSummary As Boolean
        Public Property ShowAutoFilterRow As Boolean
        Public Property FadeSelectionOnLostFocus As Boolean
        Public Shared ReadOnly CellStyleProperty As DependencyProperty = Reg(Of Style)("CellStyle", GetType(TableView))
        ''' <summary>
        ''' CellStyle is stored but never given to the DataGrid, so cells keep the default look in
        ''' this stub. DevExpress applies it to every cell.
        ''' </summary>
        Public Property CellStyle As Style
            Get
                Return CType(GetValue(CellStyleProperty), Style)
            End Get
            Set(value As Style)
                SetValue(CellStyleProperty, value)
            End Set
        End Property

        ' Cada rejilla tiene su propia vista de las filas: dos rejillas sobre la misma colección no comparten la fila nueva.
        Private _fuente As IEnumerable
        Private _filas As IEnumerable

        Friend Overrides Function FilasVista() As IEnumerable
            Dim fuente = TryCast(DataControl.ItemsSource, IEnumerable)
            If fuente IsNot _fuente Then
                _fuente = fuente
                _filas = If(fuente Is Nothing, Nothing, New CollectionViewSource With {.Source = fuente}.View)
            End If
            Return _filas
        End Function
    End Class

    ''' <summary>Vista de árbol: deriva los nodos de las filas (por clave y padre, o con ChildNodesSelector).</summary>
    Public Class TreeListView
        Inherits DataViewBase

        Private ReadOnly _visibles As New ObservableCollection(Of TreeListNode)

        Public Shared ReadOnly ChildNodesSelectorProperty As DependencyProperty = Reg(Of IChildNodesSelector)("ChildNodesSelector", GetType(TreeListView), cambio:=Sub(d, e) CType(d, TreeListView).DataControl?.RefreshData())
        ''' <summary>Con TreeDerivationMode ChildNodesSelector, da los hijos de cada nodo; se le piden al mostrarse el nodo.</summary>
        Public Property ChildNodesSelector As IChildNodesSelector
            Get
                Return CType(GetValue(ChildNodesSelectorProperty), IChildNodesSelector)
            End Get
            Set(value As IChildNodesSelector)
                SetValue(ChildNodesSelectorProperty, value)
            End Set
        End Property

        Public ReadOnly Property Nodes As New TreeListNodeCollection(Nothing)
        Public Property KeyFieldName As String
        Public Property ParentFieldName As String
        Public Property TreeDerivationMode As TreeDerivationMode
        Public Property AutoExpandAllNodes As Boolean
        ''' <summary>
        ''' ShowCheckboxes, ShowHorizontalLines, ShowVerticalLines and the checkbox header settings
        ''' are only stored here. Nodes get no check boxes, and the DataGrid always draws every grid
        ''' line, unlike DevExpress.
        ''' </summary>
        Public Property ShowCheckboxes As Boolean
        Public Property ShowHorizontalLines As Boolean = True
        Public Property ShowVerticalLines As Boolean = True
        Public Property ShowCheckboxHierarchyPathInHeader As Boolean
        Public Property CheckBoxHeaderSelectionMode As String

        Public Property FocusedNode As TreeListNode
            Get
                Return TryCast(Rejilla.SelectedItem, TreeListNode)
            End Get
            Set(value As TreeListNode)
                If value Is Nothing Then
                    If DataControl IsNot Nothing Then DataControl.CurrentItem = Nothing
                    Exit Property
                End If
                Dim p = value.ParentNode
                While p IsNot Nothing
                    p.IsExpanded = True
                    p = p.ParentNode
                End While
                If DataControl Is Nothing Then Exit Property
                DataControl.CurrentItem = value.Content
                Selecciona(value.Content)
            End Set
        End Property

        Public Function GetNodeByRowHandle(rowHandle As Integer) As TreeListNode
            Return If(rowHandle >= 0 AndAlso rowHandle < _visibles.Count, _visibles(rowHandle), Nothing)
        End Function

        Public Function GetNodeByKeyValue(keyValue As Object) As TreeListNode
            Dim it As New TreeListNodeIterator(Nodes, False)
            Do While it.MoveNext
                Dim k = LeeCampo(it.Current.Content, KeyFieldName)
                If Equals(k, keyValue) OrElse (k IsNot Nothing AndAlso keyValue IsNot Nothing AndAlso k.ToString = keyValue.ToString) Then Return it.Current
            Loop
            Return Nothing
        End Function

        Friend Overrides Function FilasVista() As IEnumerable
            Return _visibles
        End Function
        Friend Overrides Function Desenvuelve(elemento As Object) As Object
            Dim n = TryCast(elemento, TreeListNode)
            Return If(n Is Nothing, elemento, n.Content)
        End Function
        Friend Overrides Function Envuelve(fila As Object) As Object
            Dim n = _visibles.FirstOrDefault(Function(x) x.Content Is fila)
            If n Is Nothing Then
                Dim it As New TreeListNodeIterator(Nodes, False)
                Do While it.MoveNext
                    If it.Current.Content Is fila Then
                        Dim p = it.Current.ParentNode
                        While p IsNot Nothing
                            p.IsExpanded = True
                            p = p.ParentNode
                        End While
                        Return it.Current
                    End If
                Loop
            End If
            Return n
        End Function

        ''' <summary>Rehace los nodos a partir de ItemsSource conservando los desplegados.</summary>
        Friend Overrides Sub PreparaFilas()
            Dim expandidos As New HashSet(Of Object)
            Dim it As New TreeListNodeIterator(Nodes, False)
            Do While it.MoveNext
                If it.Current.IsExpanded Then expandidos.Add(Clave(it.Current))
            Loop
            Nodes.Clear()
            Dim filas = DataControl.FilasFuente().Cast(Of Object).ToList
            If TreeDerivationMode <> TreeDerivationMode.Selfreference OrElse String.IsNullOrEmpty(KeyFieldName) Then
                For Each f In filas
                    Nodes.Add(New TreeListNode(f) With {.Vista = Me})
                Next
            Else
                Dim porClave As New Dictionary(Of Object, TreeListNode)
                Dim todos = filas.Select(Function(f) New TreeListNode(f) With {.Vista = Me}).ToList
                For Each n In todos
                    Dim k = LeeCampo(n.Content, KeyFieldName)
                    If k IsNot Nothing AndAlso Not porClave.ContainsKey(k) Then porClave.Add(k, n)
                Next
                For Each n In todos
                    Dim p = LeeCampo(n.Content, ParentFieldName)
                    If p IsNot Nothing AndAlso porClave.ContainsKey(p) AndAlso porClave(p) IsNot n Then
                        porClave(p).Nodes.Add(n)
                    Else
                        Nodes.Add(n)
                    End If
                Next
                If AutoExpandAllNodes Then todos.ForEach(Sub(n) n.EstableceExpandido(True))
            End If
            Dim itr As New TreeListNodeIterator(Nodes, True)
            Do While itr.MoveNext
                CargaHijos(itr.Current)
                If expandidos.Contains(Clave(itr.Current)) Then itr.Current.EstableceExpandido(True)
            Loop
            ActualizaVisibles()
        End Sub

        ''' <summary>Con ChildNodesSelector los nodos se rehacen, así que los desplegados se recuerdan por KeyFieldName.</summary>
        Private Function Clave(n As TreeListNode) As Object
            Return If(TreeDerivationMode = TreeDerivationMode.ChildNodesSelector AndAlso Not String.IsNullOrEmpty(KeyFieldName), LeeCampo(n.Content, KeyFieldName), n.Content)
        End Function

        ''' <summary>Con ChildNodesSelector, pide una sola vez los hijos de un nodo que se muestra.</summary>
        Private Sub CargaHijos(n As TreeListNode)
            If TreeDerivationMode <> TreeDerivationMode.ChildNodesSelector OrElse ChildNodesSelector Is Nothing OrElse n.Cargado Then Exit Sub
            n.Cargado = True
            Dim hijos = ChildNodesSelector.SelectChildren(n.Content)
            If hijos Is Nothing Then Exit Sub
            For Each h In hijos
                n.Nodes.Add(New TreeListNode(h) With {.Vista = Me})
            Next
        End Sub

        ''' <summary>Rehace la lista de filas visibles sin cambiar la fila actual del control.</summary>
        Friend Sub ActualizaVisibles()
            Dim previo = Sincronizando
            Sincronizando = True
            _visibles.Clear()
            Dim it As New TreeListNodeIterator(Nodes, True)
            Do While it.MoveNext
                CargaHijos(it.Current)
                _visibles.Add(it.Current)
            Loop
            Dim actual = If(DataControl Is Nothing, Nothing, DataControl.CurrentItem)
            Rejilla.SelectedItem = If(actual Is Nothing, Nothing, _visibles.FirstOrDefault(Function(n) n.Content Is actual))
            Sincronizando = previo
        End Sub

        Friend Overrides Function DecoraPrimeraCelda(elemento As Object, celda As FrameworkElement) As FrameworkElement
            Dim n = TryCast(elemento, TreeListNode)
            If n Is Nothing Then Return celda
            Dim panel As New DockPanel With {.Margin = New Thickness(n.Level * 14, 0, 0, 0)}
            Dim flecha As New TextBlock With {.Width = 14, .Text = If(n.HasChildren, If(n.IsExpanded, "▾", "▸"), ""), .Cursor = Cursors.Hand, .VerticalAlignment = VerticalAlignment.Center}
            AddHandler flecha.MouseLeftButtonDown, Sub(s, e)
                                                       n.IsExpanded = Not n.IsExpanded
                                                       e.Handled = True
                                                   End Sub
            panel.Children.Add(flecha)
            panel.Children.Add(celda)
            Return panel
        End Function
    End Class

#End Region

#Region "Nodos"

    ''' <summary>Nodo del árbol: su fila (Content), sus hijos y si está desplegado.</summary>
    Public Class TreeListNode
        Private _expandido As Boolean
        Friend Vista As TreeListView
        Friend Padre As TreeListNode
        Friend Cargado As Boolean

        Public Sub New()
            Nodes = New TreeListNodeCollection(Me)
        End Sub
        Public Sub New(content As Object)
            Me.New()
            Me.Content = content
        End Sub

        Public Property Content As Object

        Public ReadOnly Property Nodes As TreeListNodeCollection

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return Nodes.Count > 0
            End Get
        End Property
        ''' <summary>
        ''' ParentNode and Level are Friend here, so code outside this assembly cannot read them.
        ''' DevExpress's TreeListNode exposes both publicly.
        ''' </summary>
        Friend ReadOnly Property ParentNode As TreeListNode
            Get
                Return Padre
            End Get
        End Property
        Friend ReadOnly Property Level As Integer
            Get
                Return If(Padre Is Nothing, 0, Padre.Level + 1)
            End Get
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return _expandido
            End Get
            Set(value As Boolean)
                If _expandido = value Then Exit Property
                _expandido = value
                If Vista IsNot Nothing Then Vista.ActualizaVisibles()
            End Set
        End Property
        Friend Sub EstableceExpandido(valor As Boolean)
            _expandido = valor
        End Sub
    End Class

    Public Class TreeListNodeCollection
        Inherits Collection(Of TreeListNode)
        Private ReadOnly _dueño As TreeListNode
        Friend Sub New(dueño As TreeListNode)
            _dueño = dueño
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As TreeListNode)
            item.Padre = _dueño
            If _dueño IsNot Nothing AndAlso item.Vista Is Nothing Then item.Vista = _dueño.Vista
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    ''' <summary>Recorre los nodos en profundidad (solo los visibles si visibleOnly).</summary>
    Public Class TreeListNodeIterator
        Implements IEnumerator(Of TreeListNode)
        Private ReadOnly _inicio As TreeListNodeCollection
        Private ReadOnly _soloVisibles As Boolean
        Private _pila As Stack(Of TreeListNode)
        Private _actual As TreeListNode

        Public Sub New(startNodes As TreeListNodeCollection, visibleOnly As Boolean)
            _inicio = startNodes
            _soloVisibles = visibleOnly
            Reset()
        End Sub

        Public ReadOnly Property Current As TreeListNode Implements IEnumerator(Of TreeListNode).Current
            Get
                Return _actual
            End Get
        End Property
        Private ReadOnly Property CurrentObj As Object Implements IEnumerator.Current
            Get
                Return _actual
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If _actual IsNot Nothing AndAlso (Not _soloVisibles OrElse _actual.IsExpanded) Then
                For i = _actual.Nodes.Count - 1 To 0 Step -1
                    _pila.Push(_actual.Nodes(i))
                Next
            End If
            If _pila.Count = 0 Then
                _actual = Nothing
                Return False
            End If
            _actual = _pila.Pop
            Return True
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _pila = New Stack(Of TreeListNode)(_inicio.Reverse)
            _actual = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

#End Region

    ''' <summary>Columna del DataGrid que dibuja y edita una columna de la rejilla.</summary>
    Friend Class ColumnaRejilla
        Inherits DataGridColumn
        Friend ReadOnly Columna As ColumnBase
        Private ReadOnly _vista As DataViewBase
        Private ReadOnly _primera As Boolean

        Friend Sub New(c As ColumnBase, vista As DataViewBase, primera As Boolean)
            Columna = c
            _vista = vista
            _primera = primera
            Header = If(c.Header, c.FieldName)
            Dim w = c.Width
            Width = If(w.IsStar, New DataGridLength(w.Value, DataGridLengthUnitType.Star),
                    If(w.IsAuto OrElse w.Value = 0, If(vista.AutoWidth, New DataGridLength(1, DataGridLengthUnitType.Star), DataGridLength.Auto), New DataGridLength(w.Value)))
            MinWidth = c.MinWidth
            MaxWidth = c.MaxWidth
            IsReadOnly = Not vista.EsEditable(c)
            HeaderStyle = New Style(GetType(Primitives.DataGridColumnHeader))
            HeaderStyle.Setters.Add(New Setter(Control.HorizontalContentAlignmentProperty, c.HorizontalHeaderContentAlignment))
        End Sub

        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return _vista.CreaCelda(Columna, dataItem, False, _primera)
        End Function
        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return _vista.CreaCelda(Columna, dataItem, True, _primera)
        End Function
        Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
            editingElement.Focus()
            ' Como la columna de texto de WPF: lo que se escribe sustituye al texto.
            TryCast(editingElement, TextEdit)?.Caja.SelectAll()
            Return TryCast(editingElement, BaseEdit)?.EditValue
        End Function
        ''' <summary>Vuelve a crear el contenido de la celda de la fila, si no se está editando.</summary>
        Friend Sub Redibuja(fila As DataGridRow)
            Dim celda = TryCast(GetCellContent(fila)?.Parent, DataGridCell)
            If celda IsNot Nothing AndAlso Not celda.IsEditing Then celda.Content = GenerateElement(celda, fila.Item)
        End Sub
        Protected Overrides Function CommitCellEdit(editingElement As FrameworkElement) As Boolean
            Dim ed = TryCast(editingElement, BaseEdit)
            If ed Is Nothing Then Return True
            If Not _vista.GuardaEditor(Columna, ed) Then Return False
            If _vista.ActiveEditor Is ed Then _vista.ActiveEditor = Nothing
            Return True
        End Function
        Protected Overrides Sub CancelCellEdit(editingElement As FrameworkElement, uneditedValue As Object)
            If _vista.ActiveEditor Is editingElement Then _vista.ActiveEditor = Nothing
        End Sub
    End Class

End Namespace
