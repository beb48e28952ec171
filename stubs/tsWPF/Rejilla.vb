' Stand-in for the maker's WPF framework tsWPF: its grid, grid view, grid column and layout item for the screens' XAML.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports tsl5.Datos

Namespace tsWPF

    ''' <summary>
    ''' Grid of the screens. A double click on a row runs ComandoDelegado with the cell, or else tells the host
    ''' (Enlazar). Columnas and the columns of a tsTableView are added to Columns; the Botonera buttons go to the
    ''' toolbar of the tab. Rows can be selected several at a time; with Arrastable they can be dragged out.
    ''' </summary>
    Public Class tsGridControl
        Inherits GridControl

        ' uctrabajos.xaml.vb imports this class and opens its editors through these names, unqualified.
        Public Delegate Sub Diseño(NombreDiseño As String, Elemento As FrameworkElement, Guardar As Boolean)
        Public Delegate Sub ErrorNoControlado(Aplicacion As ApCabLin, ex As Exception)

        ''' <summary>ApCabLin.AbrirUcCL, for the callbacks of this class.</summary>
        Public Shared Sub AbrirUcCL(uc As IApCabLin, Grupo As DocumentGroup, Padres As String(), dcfg As DatosConfiguracionCliente, dcn As DatosConexionCliente,
                                    Reservado As Integer, dsc As DatosSesionCliente, OtrosParametros As String, ValorCampoIndice As Object, SoloUno As Boolean,
                                    Reservado2 As Object, Diseño As Diseño, ErrorNoControlado As ErrorNoControlado)
            ApCabLin.AbrirUcCL(uc, Grupo, Padres, dcfg, dcn, Reservado, dsc, OtrosParametros, ValorCampoIndice, SoloUno, Reservado2,
                               If(Diseño Is Nothing, Nothing, New ApCabLin.Diseño(AddressOf Diseño.Invoke)),
                               If(ErrorNoControlado Is Nothing, Nothing, New ApCabLin.ErrorNoControlado(AddressOf ErrorNoControlado.Invoke)))
        End Sub

        Public Shared ReadOnly ArrastableProperty As DependencyProperty = DependencyProperty.RegisterAttached("Arrastable", GetType(Boolean), GetType(tsGridControl))

        Public Shared Function GetArrastable(d As DependencyObject) As Boolean
            Return CBool(d.GetValue(ArrastableProperty))
        End Function

        Public Shared Sub SetArrastable(d As DependencyObject, valor As Boolean)
            d.SetValue(ArrastableProperty, valor)
        End Sub

        ''' <summary>Run with the double-clicked cell (an EditGridCellData) instead of telling the host.</summary>
        Public Property ComandoDelegado As ICommand
        Public ReadOnly Property Botonera As New ObservableCollection(Of BarItem)
        Public ReadOnly Property Columnas As New ObservableCollection(Of GridColumn)
        ''' <summary>View settings declared with the grid (fixed columns).</summary>
        Public Property Funciones As Object
        Public Property ClaseTS As String
        Public Property GridOrigenDatos As String
        Public Property NombreCampo As String
        Public Property AllowInfiniteColumnWidth As Boolean
        Private _AllowIndicator As Boolean?
        ''' <summary>Shows the row indicator of the view.</summary>
        Public Property AllowIndicator As Boolean
            Get
                Return _AllowIndicator.GetValueOrDefault(True)
            End Get
            Set(value As Boolean)
                _AllowIndicator = value
            End Set
        End Property

        Public Property TableView As TableView
            Get
                Return TryCast(View, TableView)
            End Get
            Set(value As TableView)
                View = value
            End Set
        End Property

        ''' <summary>A row was double-clicked and there is no ComandoDelegado.</summary>
        Friend Event CeldaActivada(Celda As EditGridCellData)

        Private Origen As Point?

        Public Sub New()
            SelectionMode = MultiSelectMode.Row
        End Sub

        Protected Overrides Sub OnInitialized(e As EventArgs)
            MyBase.OnInitialized(e)
            Dim tv = TryCast(View, tsTableView)
            For Each c In If(tv Is Nothing, Columnas, Columnas.Concat(tv.Columns)).ToList
                Columns.Add(c)
            Next
            If View Is Nothing Then View = New TableView
            If _AllowIndicator.HasValue Then View.ShowIndicator = AllowIndicator
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(e As MouseButtonEventArgs)
            MyBase.OnMouseDoubleClick(e)
            If Fila(e.OriginalSource) Is Nothing OrElse CurrentItem Is Nothing OrElse CurrentColumn Is Nothing Then Return
            Dim celda As New EditGridCellData(CurrentColumn, CurrentItem, GetCellValue(View.FocusedRowHandle, CurrentColumn.FieldName))
            If ComandoDelegado IsNot Nothing Then
                If ComandoDelegado.CanExecute(celda) Then ComandoDelegado.Execute(celda)
            Else
                RaiseEvent CeldaActivada(celda)
            End If
        End Sub

        ''' <summary>The row of the grid that holds an element, or Nothing.</summary>
        Private Shared Function Fila(o As Object) As DataGridRow
            Dim d = TryCast(o, DependencyObject)
            While d IsNot Nothing AndAlso Not TypeOf d Is DataGridRow
                d = If(TypeOf d Is Visual, VisualTreeHelper.GetParent(d), LogicalTreeHelper.GetParent(d))
            End While
            Return CType(d, DataGridRow)
        End Function

        Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnPreviewMouseLeftButtonDown(e)
            Origen = If(Fila(e.OriginalSource) Is Nothing, Nothing, CType(e.GetPosition(Me), Point?))
        End Sub

        Protected Overrides Sub OnPreviewMouseMove(e As MouseEventArgs)
            MyBase.OnPreviewMouseMove(e)
            If Not GetArrastable(Me) OrElse Not Origen.HasValue OrElse e.LeftButton <> MouseButtonState.Pressed OrElse SelectedItems.Count = 0 Then Return
            Dim v = e.GetPosition(Me) - Origen.Value
            If Math.Abs(v.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso Math.Abs(v.Y) < SystemParameters.MinimumVerticalDragDistance Then Return
            Origen = Nothing
            DragDrop.DoDragDrop(Me, New DataObject(GetType(Object()), SelectedItems.ToArray), DragDropEffects.Copy Or DragDropEffects.Move)
        End Sub
    End Class

    ''' <summary>Table view of a tsGridControl, which may declare the grid's columns as its content.</summary>
    <ContentProperty("Columns")>
    Public Class tsTableView
        Inherits TableView

        Public ReadOnly Property Columns As New ObservableCollection(Of GridColumn)
        Public Property AllowDragDrop As Boolean
        Public Property AllowInfiniteColumnWidth As Boolean
        Public Property AllowMerging As Boolean
        Public Property ClipboardMode As String
        Public Property FocusedRowEnabled As Boolean
        Public Property SplashScreenShowMode As String
    End Class

    ''' <summary>Column of a tsGridControl.</summary>
    Public Class tsGridColumn
        Inherits GridColumn

        Public Property AllowInfiniteColumnWidth As Boolean
    End Class

    ''' <summary>Layout item holding the editor of a field; NombreCampo and ClaseTS fill its PropiedadesTS.</summary>
    Public Class tsLayoutItem
        Inherits DevExpress.Xpf.LayoutControl.LayoutItem

        Public Property PropiedadesTS As PropiedadesTS
        ''' <summary>Where the values of the field come from.</summary>
        Public Property Fuente As String

        Public Property NombreCampo As String
            Get
                Return PropiedadesTS?.NombreCampo
            End Get
            Set(value As String)
                Propiedades.NombreCampo = value
            End Set
        End Property

        Public Property ClaseTS As String
            Get
                Return PropiedadesTS?.NombreTabla
            End Get
            Set(value As String)
                Propiedades.NombreTabla = value
            End Set
        End Property

        Private Function Propiedades() As PropiedadesTS
            If PropiedadesTS Is Nothing Then PropiedadesTS = New PropiedadesTS With {.Usado = True}
            Return PropiedadesTS
        End Function
    End Class

End Namespace
