' Stand-in for the DevExpress WPF v23.2 controls (docking and navigation bar): DockLayoutManager, layout groups, panels and document tabs; NavBarControl with groups and items.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports DevExpress.Xpf.Core

Namespace DevExpress.Xpf.Docking

    ''' <summary>Elemento de la disposición: título y tamaño relativo dentro de su grupo.</summary>
    Public MustInherit Class BaseLayoutItem
        Inherits ContentControl

        Public Shared ReadOnly CaptionProperty As DependencyProperty = Reg(Of Object)("Caption", GetType(BaseLayoutItem))
        Public Shared ReadOnly ItemWidthProperty As DependencyProperty = Reg(Of GridLength)("ItemWidth", GetType(BaseLayoutItem), New GridLength(1, GridUnitType.Star))

        Public Property Caption As Object
            Get
                Return GetValue(CaptionProperty)
            End Get
            Set(value As Object)
                SetValue(CaptionProperty, value)
            End Set
        End Property
        Public Property ItemWidth As GridLength
            Get
                Return CType(GetValue(ItemWidthProperty), GridLength)
            End Get
            Set(value As GridLength)
                SetValue(ItemWidthProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' These four flags are plain properties here, not dependency properties, so they cannot be
        ''' bound or styled. Only DocumentGroup reads AllowClose, and AllowMove, AllowDrag and
        ''' AllowHide have no effect, unlike the library, where all four are dependency properties
        ''' that govern docking.
        ''' </summary>
        Public Property AllowClose As Boolean = True
        Public Property AllowMove As Boolean = True
        Public Property AllowDrag As Boolean = True
        Public Property AllowHide As Boolean = True
        ''' <summary>El grupo que lo contiene (no el panel con que se dibuja).</summary>
        Public Shadows Property Parent As LayoutGroup
    End Class

    ''' <summary>Panel con título; su contenido es el del ContentControl.</summary>
    Public Class LayoutPanel
        Inherits BaseLayoutItem
        Public Sub New()
            Dim cabecera As New FrameworkElementFactory(GetType(TextBlock))
            cabecera.SetBinding(TextBlock.TextProperty, New Binding("Caption") With {.RelativeSource = RelativeSource.TemplatedParent})
            cabecera.SetValue(DockPanel.DockProperty, Dock.Top)
            cabecera.SetValue(TextBlock.FontWeightProperty, FontWeights.Bold)
            cabecera.SetValue(TextBlock.MarginProperty, New Thickness(4, 2, 4, 2))
            Dim panel As New FrameworkElementFactory(GetType(DockPanel))
            panel.AppendChild(cabecera)
            panel.AppendChild(New FrameworkElementFactory(GetType(ContentPresenter)))
            Template = New ControlTemplate(GetType(LayoutPanel)) With {.VisualTree = panel}
        End Sub
    End Class

    ''' <summary>Documento de un DocumentGroup; se muestra como pestaña.</summary>
    Public Class DocumentPanel
        Inherits LayoutPanel
        Public Sub New()
            ClearValue(TemplateProperty)
        End Sub
    End Class

    ''' <summary>Grupo que reparte su espacio entre sus elementos según Orientation e ItemWidth/ItemHeight.</summary>
    <ContentProperty("Items")>
    Public Class LayoutGroup
        Inherits BaseLayoutItem

        Public Shared ReadOnly OrientationProperty As DependencyProperty = Reg(Of Orientation)("Orientation", GetType(LayoutGroup), Orientation.Horizontal, Sub(d, e) CType(d, LayoutGroup).Redibuja())

        Public Sub New()
            AddHandler Items.CollectionChanged, Sub()
                                                    For Each it In Items
                                                        it.Parent = Me
                                                    Next
                                                    Redibuja()
                                                End Sub
        End Sub

        Public ReadOnly Property Items As New ObservableCollection(Of BaseLayoutItem)

        Public Property Orientation As Orientation
            Get
                Return CType(GetValue(OrientationProperty), Orientation)
            End Get
            Set(value As Orientation)
                SetValue(OrientationProperty, value)
            End Set
        End Property

        Public Function Remove(item As BaseLayoutItem) As Boolean
            Return Items.Remove(item)
        End Function

        Protected Overridable Sub Redibuja()
            Dim g As New System.Windows.Controls.Grid
            Content = Nothing
            For i = 0 To Items.Count - 1
                Dim it = Items(i)
                Dim anterior = TryCast(LogicalTreeHelper.GetParent(it), Panel)
                If anterior IsNot Nothing Then anterior.Children.Remove(it)
                If Orientation = Orientation.Horizontal Then
                    g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = it.ItemWidth})
                    System.Windows.Controls.Grid.SetColumn(it, i)
                Else
                    ' In this stub vertical groups give every row an equal star height and have no
                    ' ItemHeight, unlike the library's LayoutGroup, which sizes rows by each
                    ' item's ItemHeight.
                    g.RowDefinitions.Add(New RowDefinition)
                    System.Windows.Controls.Grid.SetRow(it, i)
                End If
                g.Children.Add(it)
            Next
            Content = g
        End Sub
    End Class

    ''' <summary>Grupo de documentos: cada DocumentPanel es una pestaña con su Caption.</summary>
    Public Class DocumentGroup
        Inherits LayoutGroup

        Public Shared ReadOnly SelectedTabIndexProperty As DependencyProperty = Reg(Of Integer)("SelectedTabIndex", GetType(DocumentGroup), -1, dosVias:=True)

        Public Property SelectedTabIndex As Integer
            Get
                Return CInt(GetValue(SelectedTabIndexProperty))
            End Get
            Set(value As Integer)
                SetValue(SelectedTabIndexProperty, value)
            End Set
        End Property

        Protected Overrides Sub Redibuja()
            Dim tc = TryCast(Content, TabControl)
            If tc Is Nothing Then
                tc = New TabControl
                tc.SetBinding(Primitives.Selector.SelectedIndexProperty, New Binding("SelectedTabIndex") With {.Source = Me, .Mode = BindingMode.TwoWay})
                Content = tc
            End If
            For Each ti In tc.Items.OfType(Of TabItem).Where(Function(t) Not Items.Contains(CType(t.Content, BaseLayoutItem))).ToList
                ti.Content = Nothing
                tc.Items.Remove(ti)
            Next
            For Each it In Items
                If tc.Items.OfType(Of TabItem).Any(Function(t) t.Content Is it) Then Continue For
                Dim cab As New DockPanel
                Dim titulo As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
                titulo.SetBinding(TextBlock.TextProperty, New Binding("Caption") With {.Source = it})
                If it.AllowClose Then
                    Dim cerrar As New Button With {.Content = "×", .Margin = New Thickness(4, 0, 0, 0), .Padding = New Thickness(2, 0, 2, 0)}
                    Dim panel = it
                    ' The close button removes the panel straight from Items without raising any
                    ' closing event and without a chance to cancel it, unlike the library, whose
                    ' DockLayoutManager raises DockItemClosing first.
                    AddHandler cerrar.Click, Sub() Items.Remove(panel)
                    DockPanel.SetDock(cerrar, Dock.Right)
                    cab.Children.Add(cerrar)
                End If
                cab.Children.Add(titulo)
                tc.Items.Add(New TabItem With {.Header = cab, .Content = it})
                tc.SelectedIndex = tc.Items.Count - 1
            Next
        End Sub
    End Class

    ''' <summary>Raíz de la disposición acoplable: muestra su LayoutRoot.</summary>
    <ContentProperty("LayoutRoot")>
    Public Class DockLayoutManager
        Inherits ContentControl

        ''' <summary>
        ''' In this stub the manager only shows LayoutRoot as its content and offers no floating,
        ''' auto-hide or drag-and-drop docking, which the library's DockLayoutManager provides.
        ''' </summary>
        Public Shared ReadOnly LayoutRootProperty As DependencyProperty = Reg(Of LayoutGroup)("LayoutRoot", GetType(DockLayoutManager), cambio:=Sub(d, e) CType(d, DockLayoutManager).Content = e.NewValue)

        Public Property LayoutRoot As LayoutGroup
            Get
                Return CType(GetValue(LayoutRootProperty), LayoutGroup)
            End Get
            Set(value As LayoutGroup)
                SetValue(LayoutRootProperty, value)
            End Set
        End Property
    End Class

End Namespace

Namespace DevExpress.Xpf.NavBar

    ''' <summary>Barra de navegación: un expansor por grupo con un botón por elemento.</summary>
    <ContentProperty("Groups")>
    Public Class NavBarControl
        Inherits ContentControl

        Public Sub New()
            AddHandler Groups.CollectionChanged, AddressOf GruposCambiados
        End Sub

        Public ReadOnly Property Groups As New ObservableCollection(Of NavBarGroup)

        Private Sub GruposCambiados(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.NewItems IsNot Nothing Then
                For Each g As NavBarGroup In e.NewItems
                    AddHandler g.Items.CollectionChanged, Sub() Redibuja()
                Next
            End If
            Redibuja()
        End Sub

        Private Sub Redibuja()
            Dim panel As New StackPanel
            For Each g In Groups
                Dim lista As New StackPanel
                For Each it In g.Items
                    Dim b As New Button With {.Margin = New Thickness(2), .HorizontalContentAlignment = HorizontalAlignment.Left}
                    b.SetBinding(ContentControl.ContentProperty, New Binding("Content") With {.Source = it})
                    Dim elemento = it
                    AddHandler b.Click, Sub() elemento.PerformClick()
                    lista.Children.Add(b)
                Next
                Dim ex As New Expander With {.IsExpanded = True, .Content = lista}
                ex.SetBinding(HeaderedContentControl.HeaderProperty, New Binding("Header") With {.Source = g})
                panel.Children.Add(ex)
            Next
            Content = New ScrollViewer With {.Content = panel, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        End Sub
    End Class

    <ContentProperty("Items")>
    Public Class NavBarGroup
        Inherits FrameworkContentElement
        Public Shared ReadOnly HeaderProperty As DependencyProperty = Reg(Of Object)("Header", GetType(NavBarGroup))
        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property
        Public ReadOnly Property Items As New ObservableCollection(Of NavBarItem)
    End Class

    Public Class NavBarItem
        Inherits FrameworkContentElement
        Public Shared ReadOnly ContentProperty As DependencyProperty = Reg(Of Object)("Content", GetType(NavBarItem))
        Public Property Content As Object
            Get
                Return GetValue(ContentProperty)
            End Get
            Set(value As Object)
                SetValue(ContentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' In this stub the item offers only the Click event and has no Command property, unlike
        ''' the library's NavBarItem, which can also run a bound command.
        ''' </summary>
        Public Event Click As EventHandler

        Friend Sub PerformClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
