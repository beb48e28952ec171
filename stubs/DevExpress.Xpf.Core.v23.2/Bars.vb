' Stand-in for the DevExpress WPF v23.2 controls (bars): bar items and links, bars, BarManager and ToolBarControl, drawn as WPF toolbars and buttons.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media
Imports DevExpress.Xpf.Core

Namespace DevExpress.Xpf.Bars

    ''' <summary>
    ''' Only Large and SmallWithText exist in this stub. DevExpress also defines members such as
    ''' Default, SmallWithoutText and All, and uses the value to lay out ribbon items. Here
    ''' RibbonStyle is stored but CreaElemento ignores it and always shows image and text.
    ''' </summary>
    <Flags>
    Public Enum RibbonItemStyles
        Large = 1
        SmallWithText = 2
    End Enum

    ''' <summary>
    ''' Only Small exists here, and Bar.GlyphSize is stored but never read, so glyphs are not
    ''' switched between sizes as DevExpress does.
    ''' </summary>
    Public Enum GlyphSize
        Small
    End Enum

    ''' <summary>
    ''' Only Top exists here, and CreaBarra never reads DockInfo, so every bar goes into the one
    ''' tray above Child. DevExpress also docks bars at the bottom, left, right or floating.
    ''' </summary>
    Public Enum BarContainerType
        Top
    End Enum

    ''' <summary>
    ''' This stub's arguments carry no data, unlike DevExpress, whose ItemClickEventArgs exposes the
    ''' clicked Item and Link.
    ''' </summary>
    Public Class ItemClickEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

    ''' <summary>Elemento de barra: contenido, imagen, pista y el evento ItemClick.</summary>
    Public MustInherit Class BarItem
        Inherits FrameworkContentElement

        Public Shared ReadOnly ContentProperty As DependencyProperty = Reg(Of Object)("Content", GetType(BarItem))
        Public Shared ReadOnly GlyphProperty As DependencyProperty = Reg(Of ImageSource)("Glyph", GetType(BarItem))
        Public Shared ReadOnly HintProperty As DependencyProperty = Reg(Of Object)("Hint", GetType(BarItem))
        Public Shared ReadOnly DescriptionProperty As DependencyProperty = Reg(Of Object)("Description", GetType(BarItem))
        Public Shared ReadOnly IsVisibleProperty As DependencyProperty = Reg(Of Boolean)("IsVisible", GetType(BarItem), True)

        Public Property Content As Object
            Get
                Return GetValue(ContentProperty)
            End Get
            Set(value As Object)
                SetValue(ContentProperty, value)
            End Set
        End Property
        Public Property Glyph As ImageSource
            Get
                Return CType(GetValue(GlyphProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(GlyphProperty, value)
            End Set
        End Property
        Public Property Hint As Object
            Get
                Return GetValue(HintProperty)
            End Get
            Set(value As Object)
                SetValue(HintProperty, value)
            End Set
        End Property
        Public Property Description As Object
            Get
                Return GetValue(DescriptionProperty)
            End Get
            Set(value As Object)
                SetValue(DescriptionProperty, value)
            End Set
        End Property
        Public Property IsVisible As Boolean
            Get
                Return CBool(GetValue(IsVisibleProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsVisibleProperty, value)
            End Set
        End Property
        Public Property RibbonStyle As RibbonItemStyles

        Public Event ItemClick As ItemClickEventHandler

        Friend Overridable Sub OnItemClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs)
        End Sub

        ''' <summary>Crea el botón que representa al elemento en una barra.</summary>
        Friend Overridable Function CreaElemento() As FrameworkElement
            Dim b = CreaBoton()
            Dim panel As New StackPanel With {.Orientation = Orientation.Horizontal}
            Dim img As New Image With {.MaxHeight = 32, .Margin = New Thickness(0, 0, 2, 0)}
            img.SetBinding(Image.SourceProperty, New Binding("Glyph") With {.Source = Me})
            Dim txt As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
            txt.SetBinding(TextBlock.TextProperty, New Binding("Content") With {.Source = Me})
            panel.Children.Add(img)
            panel.Children.Add(txt)
            b.Content = panel
            b.SetBinding(FrameworkElement.ToolTipProperty, New Binding("Hint") With {.Source = Me})
            b.SetBinding(UIElement.IsEnabledProperty, New Binding("IsEnabled") With {.Source = Me})
            b.SetBinding(UIElement.VisibilityProperty, New Binding("IsVisible") With {.Source = Me, .Converter = New BooleanToVisibilityConverter})
            AddHandler b.Click, Sub() OnItemClick()
            Return b
        End Function

        Friend Overridable Function CreaBoton() As ButtonBase
            Return New Button
        End Function
    End Class

    Public Class BarButtonItem
        Inherits BarItem
    End Class

    Public Class BarCheckItem
        Inherits BarItem
        Public Shared ReadOnly IsCheckedProperty As DependencyProperty = Reg(Of Boolean?)("IsChecked", GetType(BarCheckItem), False, dosVias:=True)
        Public Property IsChecked As Boolean?
            Get
                Return CType(GetValue(IsCheckedProperty), Boolean?)
            End Get
            Set(value As Boolean?)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property
        Friend Overrides Function CreaBoton() As ButtonBase
            Dim t As New ToggleButton
            t.SetBinding(ToggleButton.IsCheckedProperty, New Binding("IsChecked") With {.Source = Me, .Mode = BindingMode.TwoWay})
            Return t
        End Function
    End Class

    Public Class BarItemSeparator
        Inherits BarItem
        Friend Overrides Function CreaElemento() As FrameworkElement
            Return New Separator
        End Function
    End Class

    Public MustInherit Class BarItemLinkBase
        Inherits FrameworkContentElement
    End Class

    ''' <summary>Enlace de una barra a un elemento del BarManager, buscado por su nombre (BarItemName).</summary>
    Public Class BarItemLink
        Inherits BarItemLinkBase
        Public Property BarItemName As String
        Friend ElementoDirecto As BarItem

        Friend Function Elemento(gestor As BarManager) As BarItem
            If ElementoDirecto IsNot Nothing Then Return ElementoDirecto
            If gestor Is Nothing Then Return Nothing
            Return gestor.Items.FirstOrDefault(Function(i) i.Name = BarItemName)
        End Function
    End Class

    Public Class BarButtonItemLink
        Inherits BarItemLink
    End Class

    Public Class BarDockInfo
        Inherits DependencyObject
        Public Property ContainerType As BarContainerType
        Public Property IsTearOffMenuVisible As Boolean
        Public Property AllowRotate As Boolean
    End Class

    ''' <summary>Barra de un BarManager: sus elementos (contenido XAML) se enlazan en ItemLinks.</summary>
    <ContentProperty("Items")>
    Public Class Bar
        Inherits FrameworkContentElement

        Public Sub New()
            AddHandler Items.CollectionChanged, AddressOf ElementosCambiados
            AddHandler ItemLinks.CollectionChanged, Sub() RaiseEvent Cambiada(Me, EventArgs.Empty)
        End Sub

        Public ReadOnly Property Items As New ObservableCollection(Of BarItem)
        Public ReadOnly Property ItemLinks As New ObservableCollection(Of BarItemLinkBase)
        Public Property DockInfo As BarDockInfo
        Public Property Caption As String
        Public Property GlyphSize As GlyphSize
        ''' <summary>
        ''' These flags, like BarManager.AllowCustomization, are stored but never read, so the stub
        ''' offers none of the drag widget, hiding or customization menus that DevExpress bars
        ''' provide.
        ''' </summary>
        Public Property ShowDragWidget As Boolean
        Public Property AllowQuickCustomization As Boolean
        Public Property AllowCustomizationMenu As Boolean
        Public Property AllowHide As Boolean
        Public Property AllowRemove As Boolean
        Public Property AllowCollapse As Boolean

        Friend Event Cambiada As EventHandler

        Private Sub ElementosCambiados(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.NewItems Is Nothing Then Exit Sub
            For Each it As BarItem In e.NewItems
                ItemLinks.Add(New BarItemLink With {.ElementoDirecto = it, .BarItemName = it.Name})
            Next
        End Sub

        Friend Function CreaBarra(gestor As BarManager) As ToolBar
            Dim tb As New ToolBar With {.Header = Caption}
            For Each l In ItemLinks
                Dim it = If(TypeOf l Is BarItemLink, CType(l, BarItemLink).Elemento(gestor), Nothing)
                If it IsNot Nothing Then tb.Items.Add(it.CreaElemento())
            Next
            Return tb
        End Function
    End Class

    ''' <summary>Gestor de barras: muestra sus barras arriba y su Child debajo.</summary>
    <ContentProperty("Child")>
    Public Class BarManager
        Inherits ContentControl

        Public Shared ReadOnly ChildProperty As DependencyProperty = Reg(Of UIElement)("Child", GetType(BarManager), cambio:=Sub(d, e) CType(d, BarManager).Redibuja())

        Private ReadOnly _bandeja As New ToolBarTray
        Private ReadOnly _panel As New DockPanel

        Public Sub New()
            DockPanel.SetDock(_bandeja, Dock.Top)
            _panel.Children.Add(_bandeja)
            Content = _panel
            AddHandler Bars.CollectionChanged, AddressOf BarrasCambiadas
            AddHandler Items.CollectionChanged, Sub() Redibuja()
        End Sub

        Public ReadOnly Property Bars As New ObservableCollection(Of Bar)
        Public ReadOnly Property Items As New ObservableCollection(Of BarItem)
        Public Property AllowCustomization As Boolean

        Public Property Child As UIElement
            Get
                Return CType(GetValue(ChildProperty), UIElement)
            End Get
            Set(value As UIElement)
                SetValue(ChildProperty, value)
            End Set
        End Property

        Private Sub BarrasCambiadas(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.NewItems IsNot Nothing Then
                For Each b As Bar In e.NewItems
                    AddHandler b.Cambiada, Sub() Redibuja()
                Next
            End If
            Redibuja()
        End Sub

        Private Sub Redibuja()
            _bandeja.ToolBars.Clear()
            For Each b In Bars
                _bandeja.ToolBars.Add(b.CreaBarra(Me))
            Next
            While _panel.Children.Count > 1
                _panel.Children.RemoveAt(1)
            End While
            If Child IsNot Nothing Then _panel.Children.Add(Child)
        End Sub
    End Class

    ''' <summary>Barra de herramientas suelta cuyos elementos se declaran como contenido.</summary>
    Public Class ToolBarControl
        Inherits ToolBar

        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            Dim it = TryCast(item, BarItem)
            Dim cp = TryCast(element, ContentPresenter)
            If it IsNot Nothing AndAlso cp IsNot Nothing Then
                cp.Content = it.CreaElemento()
            Else
                MyBase.PrepareContainerForItemOverride(element, item)
            End If
        End Sub
    End Class

End Namespace
