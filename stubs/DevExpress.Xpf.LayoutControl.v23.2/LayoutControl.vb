' Stand-in for the DevExpress WPF v23.2 controls (layout control): LayoutControl, LayoutGroup (plain or group box) and LayoutItem (label beside or above its content).
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/layoutcontrol", "DevExpress.Xpf.LayoutControl")>

Namespace DevExpress.Xpf.LayoutControl

    Public Enum LayoutGroupView
        Group
        GroupBox
    End Enum

    Public Enum LayoutItemLabelPosition
        Left
        Top
    End Enum

    ''' <summary>Grupo que apila sus elementos según Orientation; con View=GroupBox los enmarca con Header.</summary>
    Public Class LayoutGroup
        Inherits ItemsControl

        Public Shared ReadOnly OrientationProperty As DependencyProperty = DependencyProperty.Register("Orientation", GetType(Orientation), GetType(LayoutGroup),
            New FrameworkPropertyMetadata(Orientation.Horizontal, FrameworkPropertyMetadataOptions.AffectsMeasure))
        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(LayoutGroup))
        Public Shared ReadOnly ViewProperty As DependencyProperty = DependencyProperty.Register("View", GetType(LayoutGroupView), GetType(LayoutGroup),
            New PropertyMetadata(LayoutGroupView.Group, Sub(d, e) CType(d, LayoutGroup).AplicaPlantilla()))

        Private Shared ReadOnly Panel As New ItemsPanelTemplate(New FrameworkElementFactory(GetType(PanelDisposicion)))

        Public Sub New()
            ItemsPanel = Panel
            AplicaPlantilla()
        End Sub

        Public Property Orientation As Orientation
            Get
                Return CType(GetValue(OrientationProperty), Orientation)
            End Get
            Set(value As Orientation)
                SetValue(OrientationProperty, value)
            End Set
        End Property
        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property
        Public Property View As LayoutGroupView
            Get
                Return CType(GetValue(ViewProperty), LayoutGroupView)
            End Get
            Set(value As LayoutGroupView)
                SetValue(ViewProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' ItemSpace is a plain property in this stub, so bindings and styles cannot target it, and
        ''' changing it does not remeasure the panel; DevExpress backs ItemSpace with a dependency
        ''' property.
        ''' </summary>
        Public Property ItemSpace As Double = 4
        Public Property GroupBoxAdornerHeaderTemplate As DataTemplate

        Private Sub AplicaPlantilla()
            Dim presentador As New FrameworkElementFactory(GetType(ItemsPresenter))
            Dim raiz As FrameworkElementFactory
            If View = LayoutGroupView.GroupBox Then
                raiz = New FrameworkElementFactory(GetType(GroupBox))
                raiz.SetBinding(HeaderedContentControl.HeaderProperty, New Binding("Header") With {.RelativeSource = RelativeSource.TemplatedParent})
                raiz.SetValue(FrameworkElement.MarginProperty, New Thickness(2))
            Else
                raiz = New FrameworkElementFactory(GetType(Border))
            End If
            raiz.SetBinding(Control.PaddingProperty, New Binding("Padding") With {.RelativeSource = RelativeSource.TemplatedParent})
            raiz.SetBinding(Control.BackgroundProperty, New Binding("Background") With {.RelativeSource = RelativeSource.TemplatedParent})
            raiz.AppendChild(presentador)
            Template = New ControlTemplate(GetType(LayoutGroup)) With {.VisualTree = raiz}
        End Sub
    End Class

    ''' <summary>Raíz de la disposición; define las propiedades adjuntas de sus elementos.</summary>
    Public Class LayoutControl
        Inherits LayoutGroup

        Public Shared ReadOnly AllowVerticalProperty As DependencyProperty = DependencyProperty.RegisterAttached("AllowVertical", GetType(Boolean), GetType(LayoutControl), New PropertyMetadata(True))
        ''' <summary>
        ''' Nothing in this stub reads AllowHorizontalSizing, so setting it adds no sizing handle,
        ''' whereas in DevExpress it lets the user resize the item horizontally at run time.
        ''' </summary>
        Public Shared ReadOnly AllowHorizontalSizingProperty As DependencyProperty = DependencyProperty.RegisterAttached("AllowHorizontalSizing", GetType(Boolean), GetType(LayoutControl), New PropertyMetadata(False))

        Public Shared Function GetAllowVertical(d As DependencyObject) As Boolean
            Return CBool(d.GetValue(AllowVerticalProperty))
        End Function
        Public Shared Sub SetAllowVertical(d As DependencyObject, valor As Boolean)
            d.SetValue(AllowVerticalProperty, valor)
        End Sub
        Public Shared Function GetAllowHorizontalSizing(d As DependencyObject) As Boolean
            Return CBool(d.GetValue(AllowHorizontalSizingProperty))
        End Function
        Public Shared Sub SetAllowHorizontalSizing(d As DependencyObject, valor As Boolean)
            d.SetValue(AllowHorizontalSizingProperty, valor)
        End Sub
    End Class

    ''' <summary>Elemento con etiqueta: Label a la izquierda o encima de su contenido.</summary>
    Public Class LayoutItem
        Inherits ContentControl

        Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(Object), GetType(LayoutItem))
        Public Shared ReadOnly LabelPositionProperty As DependencyProperty = DependencyProperty.Register("LabelPosition", GetType(LayoutItemLabelPosition), GetType(LayoutItem),
            New PropertyMetadata(LayoutItemLabelPosition.Left, Sub(d, e) CType(d, LayoutItem).AplicaPlantilla()))

        Public Sub New()
            AplicaPlantilla()
        End Sub

        Public Property Label As Object
            Get
                Return GetValue(LabelProperty)
            End Get
            Set(value As Object)
                SetValue(LabelProperty, value)
            End Set
        End Property
        Public Property LabelPosition As LayoutItemLabelPosition
            Get
                Return CType(GetValue(LabelPositionProperty), LayoutItemLabelPosition)
            End Get
            Set(value As LayoutItemLabelPosition)
                SetValue(LabelPositionProperty, value)
            End Set
        End Property
        Public Property FieldAlignment As HorizontalAlignment = HorizontalAlignment.Stretch
        Public Property IsReadOnly As Boolean

        Private Sub AplicaPlantilla()
            Dim etiqueta As New FrameworkElementFactory(GetType(ContentPresenter))
            etiqueta.SetBinding(ContentPresenter.ContentProperty, New Binding("Label") With {.RelativeSource = RelativeSource.TemplatedParent})
            etiqueta.SetValue(DockPanel.DockProperty, If(LabelPosition = LayoutItemLabelPosition.Top, Dock.Top, Dock.Left))
            etiqueta.SetValue(FrameworkElement.VerticalAlignmentProperty, If(LabelPosition = LayoutItemLabelPosition.Top, VerticalAlignment.Top, VerticalAlignment.Center))
            etiqueta.SetValue(FrameworkElement.MarginProperty, New Thickness(0, 0, 6, 2))
            Dim panel As New FrameworkElementFactory(GetType(DockPanel))
            panel.SetBinding(Control.MarginProperty, New Binding("Padding") With {.RelativeSource = RelativeSource.TemplatedParent})
            panel.AppendChild(etiqueta)
            panel.AppendChild(New FrameworkElementFactory(GetType(ContentPresenter)))
            Template = New ControlTemplate(GetType(LayoutItem)) With {.VisualTree = panel}
        End Sub
    End Class

    ''' <summary>
    ''' Panel de los grupos: apila en la dirección del grupo; reparte el espacio sobrante entre
    ''' los elementos que se estiran (en horizontal los de alineación Stretch; en vertical los
    ''' marcados Stretch o que contienen rejillas o pestañas).
    ''' </summary>
    Friend Class PanelDisposicion
        Inherits Panel

        Private ReadOnly Property Grupo As LayoutGroup
            Get
                Return TryCast(ItemsControl.GetItemsOwner(Me), LayoutGroup)
            End Get
        End Property

        Private ReadOnly Property Vertical As Boolean
            Get
                Return Grupo Is Nothing OrElse Grupo.Orientation = Orientation.Vertical
            End Get
        End Property

        Private Shared Function SeEstira(e As UIElement, vertical As Boolean) As Boolean
            Dim fe = TryCast(e, FrameworkElement)
            If fe Is Nothing Then Return False
            If Not vertical Then Return fe.HorizontalAlignment = HorizontalAlignment.Stretch
            If fe.ReadLocalValue(VerticalAlignmentProperty) IsNot DependencyProperty.UnsetValue Then Return fe.VerticalAlignment = VerticalAlignment.Stretch
            If TypeOf e Is TabControl OrElse TypeOf e Is Global.DevExpress.Xpf.Grid.DataControlBase Then Return True
            If TypeOf e Is LayoutGroup Then Return CType(e, LayoutGroup).Items.OfType(Of UIElement).Any(Function(h) SeEstira(h, True))
            If TypeOf e Is ContentControl Then Return SeEstira(TryCast(CType(e, ContentControl).Content, UIElement), True)
            Return False
        End Function

        Private Function Reparte(disponible As Size, medir As Boolean) As Size
            Dim v = Vertical
            Dim hijos = InternalChildren.Cast(Of UIElement).Where(Function(h) h.Visibility <> Visibility.Collapsed).ToList
            Dim espacio = If(Grupo Is Nothing, 0, Grupo.ItemSpace) * Math.Max(0, hijos.Count - 1)
            Dim total = If(v, disponible.Height, disponible.Width)
            Dim transversal = If(v, disponible.Width, disponible.Height)
            Dim estirables = hijos.Where(Function(h) SeEstira(h, v)).ToList
            Dim fijo As Double = 0
            For Each h In hijos.Except(estirables)
                If medir Then h.Measure(If(v, New Size(transversal, Double.PositiveInfinity), New Size(Double.PositiveInfinity, transversal)))
                fijo += If(v, h.DesiredSize.Height, h.DesiredSize.Width)
            Next
            Dim parte = If(Double.IsInfinity(total) OrElse estirables.Count = 0, Double.PositiveInfinity, Math.Max(0, total - fijo - espacio) / estirables.Count)
            Dim pos As Double = 0
            Dim maxT As Double = 0
            For Each h In hijos
                Dim estira = estirables.Contains(h)
                If medir AndAlso estira Then h.Measure(If(v, New Size(transversal, parte), New Size(parte, transversal)))
                Dim largo = If(estira AndAlso Not Double.IsInfinity(parte), parte, If(v, h.DesiredSize.Height, h.DesiredSize.Width))
                If Not medir Then h.Arrange(If(v, New Rect(0, pos, transversal, largo), New Rect(pos, 0, largo, transversal)))
                pos += largo + If(Grupo Is Nothing, 0, Grupo.ItemSpace)
                maxT = Math.Max(maxT, If(v, h.DesiredSize.Width, h.DesiredSize.Height))
            Next
            pos = Math.Max(0, pos - If(Grupo Is Nothing OrElse hijos.Count = 0, 0, Grupo.ItemSpace))
            If Not medir Then Return disponible
            Return If(v, New Size(maxT, pos), New Size(pos, maxT))
        End Function

        Protected Overrides Function MeasureOverride(availableSize As Size) As Size
            Return Reparte(availableSize, True)
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
            Return Reparte(finalSize, False)
        End Function
    End Class

End Namespace
