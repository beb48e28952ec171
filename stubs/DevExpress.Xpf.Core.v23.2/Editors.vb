' Stand-in for the DevExpress WPF v23.2 controls (editors): editors holding EditValue (text, buttons, combo, date, check, list), their grid settings, validation and value-change args.
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors.Settings

Namespace DevExpress.Xpf.Editors

    Public Class EditValueChangedEventArgs
        Inherits RoutedEventArgs
        Public Sub New(newValue As Object)
            Me.NewValue = newValue
        End Sub
        ''' <summary>
        ''' This stub's args carry only NewValue, while DevExpress's EditValueChangedEventArgs also
        ''' gives OldValue.
        ''' </summary>
        Public ReadOnly Property NewValue As Object
    End Class
    Public Delegate Sub EditValueChangedEventHandler(sender As Object, e As EditValueChangedEventArgs)

    Public Class EditValueChangingEventArgs
        Inherits EditValueChangedEventArgs
        Public Sub New(newValue As Object)
            MyBase.New(newValue)
        End Sub
        Public Property IsCancel As Boolean
    End Class
    Public Delegate Sub EditValueChangingEventHandler(sender As Object, e As EditValueChangingEventArgs)

    ''' <summary>Datos de la validación de un valor: el manejador pone IsValid y ErrorContent.</summary>
    Public Class ValidationEventArgs
        Inherits RoutedEventArgs
        Public Sub New(value As Object)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Object
        Public Property IsValid As Boolean = True
        Public Property ErrorContent As Object
        Public Property ErrorType As DevExpress.XtraEditors.DXErrorProvider.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
    End Class
    Public Delegate Sub ValidationEventHandler(sender As Object, e As ValidationEventArgs)

    ''' <summary>Editor base: guarda EditValue, avisa de sus cambios y de su validación; dibuja un único elemento hijo.</summary>
    Public MustInherit Class BaseEdit
        Inherits Control

        Public Shared ReadOnly EditValueProperty As DependencyProperty = Reg(Of Object)("EditValue", GetType(BaseEdit), cambio:=Sub(d, e) CType(d, BaseEdit).ValorCambiado(e.OldValue, e.NewValue), dosVias:=True)
        Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = Reg(Of Boolean)("IsReadOnly", GetType(BaseEdit))

        Public Property EditValue As Object
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property
        Public Property IsReadOnly As Boolean
            Get
                Return CBool(GetValue(IsReadOnlyProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsReadOnlyProperty, value)
            End Set
        End Property
        Public Property DisplayFormatString As String

        Public Event EditValueChanged As EditValueChangedEventHandler
        Public Event Validate As ValidationEventHandler
        ''' <summary>Antes de que el usuario cambie el valor; con IsCancel el valor no cambia.</summary>
        Public Event EditValueChanging As EditValueChangingEventHandler

        ''' <summary>Lanza EditValueChanging; False si el manejador cancela el cambio.</summary>
        Protected Function PermiteCambio(nuevo As Object) As Boolean
            ' Only CheckEdit calls this, so in this stub no other editor raises EditValueChanging.
            ' DevExpress editors raise it before a user edit changes the value.
            Dim e As New EditValueChangingEventArgs(nuevo)
            RaiseEvent EditValueChanging(Me, e)
            Return Not e.IsCancel
        End Function

        Private _pendiente As Boolean

        Protected Sub New()
            IsTabStop = False
        End Sub

        Private Sub ValorCambiado(anterior As Object, nuevo As Object)
            _pendiente = True
            OnEditValueChanged(anterior, nuevo)
            RaiseEvent EditValueChanged(Me, New EditValueChangedEventArgs(nuevo))
        End Sub

        Protected Overridable Sub OnEditValueChanged(anterior As Object, nuevo As Object)
        End Sub

        ''' <summary>Lanza Validate con el valor actual y devuelve si es válido.</summary>
        Public Function DoValidate() As Boolean
            _pendiente = False
            Dim e As New ValidationEventArgs(EditValue)
            RaiseEvent Validate(Me, e)
            ' In this stub a failed validation shows only as the editor's ToolTip, and ErrorType
            ' is ignored. DevExpress editors show an error icon for it.
            ToolTip = If(e.IsValid, Nothing, e.ErrorContent)
            Return e.IsValid
        End Function

        Protected Overrides Sub OnLostKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnLostKeyboardFocus(e)
            If _pendiente AndAlso Not IsKeyboardFocusWithin Then DoValidate()
        End Sub

        ' Elemento WPF que dibuja el editor; el foco pasa al control que contiene.
        Private _hijo As UIElement
        Private _foco As UIElement
        Friend Sub EstableceHijo(h As UIElement)
            If _hijo IsNot Nothing Then RemoveVisualChild(_hijo)
            _hijo = h
            If TypeOf h Is Control Then _foco = h
            AddVisualChild(h)
            InvalidateMeasure()
        End Sub
        Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnGotKeyboardFocus(e)
            If e.NewFocus Is Me AndAlso _foco IsNot Nothing Then Keyboard.Focus(_foco)
        End Sub
        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return If(_hijo Is Nothing, 0, 1)
            End Get
        End Property
        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return _hijo
        End Function
        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            If _hijo Is Nothing Then Return New Size
            _hijo.Measure(constraint)
            Return _hijo.DesiredSize
        End Function
        Protected Overrides Function ArrangeOverride(arrangeBounds As Size) As Size
            If _hijo IsNot Nothing Then _hijo.Arrange(New Rect(arrangeBounds))
            Return arrangeBounds
        End Function

        Friend Function Enlace(ruta As String, Optional modo As BindingMode = BindingMode.OneWay) As Binding
            Return New Binding(ruta) With {.Source = Me, .Mode = modo}
        End Function
    End Class

    ''' <summary>Editor de texto: un TextBox cuyo texto se refleja en EditValue.</summary>
    Public Class TextEdit
        Inherits BaseEdit

        Public Shared ReadOnly TextProperty As DependencyProperty = Reg(Of String)("Text", GetType(TextEdit), "", Sub(d, e) CType(d, TextEdit).TextoCambiado(), dosVias:=True)

        Friend ReadOnly Caja As New TextBox
        Private _sincronizando As Boolean

        Public Sub New()
            Caja.SetBinding(TextBox.TextProperty, New Binding("Text") With {.Source = Me, .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
            Caja.SetBinding(TextBox.IsReadOnlyProperty, Enlace("IsReadOnly"))
            Caja.SetBinding(TextBox.CharacterCasingProperty, Enlace("CharacterCasing"))
            Caja.SetBinding(TextBox.TextWrappingProperty, Enlace("TextWrapping"))
            EstableceHijo(Caja)
        End Sub

        Public Property Text As String
            Get
                Return CStr(GetValue(TextProperty))
            End Get
            Set(value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

        Public Shared ReadOnly CharacterCasingProperty As DependencyProperty = Reg(Of CharacterCasing)("CharacterCasing", GetType(TextEdit))
        Public Property CharacterCasing As CharacterCasing
            Get
                Return CType(GetValue(CharacterCasingProperty), CharacterCasing)
            End Get
            Set(value As CharacterCasing)
                SetValue(CharacterCasingProperty, value)
            End Set
        End Property
        Public Shared ReadOnly TextWrappingProperty As DependencyProperty = Reg(Of TextWrapping)("TextWrapping", GetType(TextEdit), TextWrapping.NoWrap)
        Public Property TextWrapping As TextWrapping
            Get
                Return CType(GetValue(TextWrappingProperty), TextWrapping)
            End Get
            Set(value As TextWrapping)
                SetValue(TextWrappingProperty, value)
            End Set
        End Property

        ''' <summary>Texto que muestra ahora la caja.</summary>
        Public ReadOnly Property EditText As String
            Get
                Return Caja.Text
            End Get
        End Property
        ''' <summary>
        ''' NullText is only stored in this stub, so an empty editor shows nothing. DevExpress shows
        ''' NullText while the value is empty.
        ''' </summary>
        Public Property NullText As String
        Public Property AutoHeight As Boolean
        Public Property CommitMode As String
        Public Property Label As Object
        Public Property RequiresTwoPhaseValidation As Boolean
        Public Property SelectionBrush As Brush

        Private Sub TextoCambiado()
            If _sincronizando Then Exit Sub
            _sincronizando = True
            EditValue = If(Text = "" AndAlso EditValue Is Nothing, Nothing, Text)
            _sincronizando = False
        End Sub

        Protected Overrides Sub OnEditValueChanged(anterior As Object, nuevo As Object)
            If _sincronizando Then Exit Sub
            _sincronizando = True
            Text = If(nuevo Is Nothing, "", If(String.IsNullOrEmpty(DisplayFormatString) OrElse Not TypeOf nuevo Is IFormattable, nuevo.ToString, CType(nuevo, IFormattable).ToString(DisplayFormatString, Nothing)))
            _sincronizando = False
        End Sub
    End Class

    Public Enum GlyphKind
        Regular
        Cancel
        Download
        Refresh
        GotoEnd
        GotoStart
        GotoToday
        Check
    End Enum

    ''' <summary>Botón de un ButtonEdit (o de sus ajustes de columna): Click al pulsarlo.</summary>
    Public Class ButtonInfo
        Inherits FrameworkContentElement

        Public Shared ReadOnly ContentProperty As DependencyProperty = Reg(Of Object)("Content", GetType(ButtonInfo))

        Public Property Content As Object
            Get
                Return GetValue(ContentProperty)
            End Get
            Set(value As Object)
                SetValue(ContentProperty, value)
            End Set
        End Property
        Public Property GlyphKind As GlyphKind = GlyphKind.Regular
        Public Property IsDefaultButton As Boolean

        Public Event Click As RoutedEventHandler

        Friend Sub Pulsa()
            RaiseEvent Click(Me, New RoutedEventArgs)
        End Sub

        Private Shared ReadOnly Simbolos As New Dictionary(Of GlyphKind, String) From {
            {GlyphKind.Regular, "…"}, {GlyphKind.Cancel, "✕"}, {GlyphKind.Download, "⤓"}, {GlyphKind.Refresh, "⟳"},
            {GlyphKind.GotoEnd, "⇥"}, {GlyphKind.GotoStart, "⇤"}, {GlyphKind.GotoToday, "◉"}, {GlyphKind.Check, "✓"}}

        ''' <summary>Crea los botones WPF: los declarados y, si procede, el botón por defecto.</summary>
        Friend Shared Function CreaBotones(botones As IEnumerable(Of ButtonInfo), porDefecto As Boolean, alPulsarDefecto As Action, Optional antes As Action = Nothing) As List(Of Button)
            Dim lista As New List(Of Button)
            If porDefecto AndAlso Not botones.Any(Function(b) b.IsDefaultButton) Then
                Dim b As New Button With {.Content = Simbolos(GlyphKind.Regular), .Padding = New Thickness(3, 0, 3, 0)}
                AddHandler b.Click, Sub()
                                        If antes IsNot Nothing Then antes()
                                        alPulsarDefecto()
                                    End Sub
                lista.Add(b)
            End If
            For Each bi In botones
                Dim info = bi
                Dim b As New Button With {.Padding = New Thickness(3, 0, 3, 0)}
                b.Content = If(info.Content, If(Simbolos.ContainsKey(info.GlyphKind), Simbolos(info.GlyphKind), Nothing))
                b.SetBinding(UIElement.IsEnabledProperty, New Binding("IsEnabled") With {.Source = info})
                AddHandler b.Click, Sub()
                                        If antes IsNot Nothing Then antes()
                                        info.Pulsa()
                                        If info.IsDefaultButton Then alPulsarDefecto()
                                    End Sub
                lista.Add(b)
            Next
            Return lista
        End Function
    End Class

    ''' <summary>Editor de texto con botones a la derecha; el botón por defecto lanza DefaultButtonClick.</summary>
    <ContentProperty("Buttons")>
    Public Class ButtonEdit
        Inherits TextEdit

        Protected ReadOnly Panel As New DockPanel

        Public Sub New()
            ' Buttons are built only when the editor loads, so in this stub ButtonInfo items added
            ' to Buttons afterwards stay hidden until the next load. DevExpress shows them as the
            ' collection changes.
            AddHandler Loaded, Sub() DibujaBotones()
            EstableceHijo(Panel)
            Panel.Children.Add(Caja)
        End Sub

        Public ReadOnly Property Buttons As New ObservableCollection(Of ButtonInfo)
        Public Property AllowDefaultButton As Boolean? = True

        Public Shared ReadOnly IsTextEditableProperty As DependencyProperty = Reg(Of Boolean)("IsTextEditable", GetType(ButtonEdit), True, Sub(d, e) CType(d, ButtonEdit).Caja.IsReadOnly = Not CBool(e.NewValue))
        Public Property IsTextEditable As Boolean
            Get
                Return CBool(GetValue(IsTextEditableProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsTextEditableProperty, value)
            End Set
        End Property

        Public Event DefaultButtonClick As RoutedEventHandler

        Friend Sub PulsaDefecto()
            RaiseEvent DefaultButtonClick(Me, New RoutedEventArgs)
        End Sub

        Private Sub DibujaBotones()
            Panel.Children.Clear()
            For Each b In ButtonInfo.CreaBotones(Buttons, AllowDefaultButton <> False, AddressOf PulsaDefecto)
                DockPanel.SetDock(b, Dock.Right)
                Panel.Children.Add(b)
            Next
            Panel.Children.Add(Caja)
        End Sub
    End Class

    ''' <summary>
    ''' Lista desplegable: EditValue es el ValueMember del elemento elegido (o el propio elemento).
    ''' El valor no depende de la lista: cambiar ItemsSource solo vuelve a mostrar el elegido.
    ''' </summary>
    Public Class ComboBoxEdit
        Inherits ButtonEdit

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = Reg(Of IEnumerable)("ItemsSource", GetType(ComboBoxEdit), cambio:=Sub(d, e) CType(d, ComboBoxEdit).Muestra())
        Private ReadOnly _lista As New ComboBox
        Private _fijando As Boolean

        Public Sub New()
            _lista.SetBinding(UIElement.IsEnabledProperty, New Binding("IsReadOnly") With {.Source = Me, .Converter = New Negacion})
            AddHandler _lista.SelectionChanged, AddressOf Elegido
            AddHandler Loaded, Sub() Muestra()
            ' This replaces the ButtonEdit panel as the editor's only visual child, so in this
            ' stub a ComboBoxEdit shows no Buttons, no default button and no text box to type in.
            ' A DevExpress combo is a button editor with editable text.
            EstableceHijo(_lista)
        End Sub

        Public Property ItemsSource As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property
        Public Property DisplayMember As String
        Public Property ValueMember As String

        Private Sub Muestra()
            _fijando = True
            _lista.ItemsSource = ItemsSource
            _lista.DisplayMemberPath = DisplayMember
            _lista.SelectedValuePath = ValueMember
            If String.IsNullOrEmpty(ValueMember) Then _lista.SelectedItem = EditValue Else _lista.SelectedValue = EditValue
            _fijando = False
        End Sub

        Private Sub Elegido(sender As Object, e As SelectionChangedEventArgs)
            If _fijando OrElse Not (_lista.IsDropDownOpen OrElse _lista.IsKeyboardFocusWithin) Then Exit Sub
            EditValue = If(String.IsNullOrEmpty(ValueMember), _lista.SelectedItem, _lista.SelectedValue)
        End Sub

        Protected Overrides Sub OnEditValueChanged(anterior As Object, nuevo As Object)
            If Not _fijando Then Muestra()
        End Sub
    End Class

    ''' <summary>Editor de contraseña: EditValue es el texto del PasswordBox.</summary>
    Public Class PasswordBoxEdit
        Inherits BaseEdit
        Private ReadOnly _caja As New PasswordBox
        Public Sub New()
            AddHandler _caja.PasswordChanged, Sub() If Not Equals(EditValue, _caja.Password) Then EditValue = _caja.Password
            EstableceHijo(_caja)
        End Sub
        Protected Overrides Sub OnEditValueChanged(anterior As Object, nuevo As Object)
            Dim texto = If(nuevo Is Nothing, "", nuevo.ToString)
            If _caja.Password <> texto Then _caja.Password = texto
        End Sub
    End Class

    Public Class DateEdit
        Inherits ButtonEdit
        Public Sub New()
            Dim dp As New DatePicker
            dp.SetBinding(DatePicker.SelectedDateProperty, Enlace("EditValue", BindingMode.TwoWay))
            dp.SetBinding(UIElement.IsEnabledProperty, New Binding("IsReadOnly") With {.Source = Me, .Converter = New Negacion})
            ' The DatePicker likewise replaces the ButtonEdit panel, so in this stub Buttons and
            ' DisplayFormatString have no visible effect. DevExpress DateEdit shows its buttons
            ' and formats its text.
            EstableceHijo(dp)
        End Sub
    End Class

    ''' <summary>Casilla: IsChecked y EditValue van a la par; lanza Checked y Unchecked.</summary>
    Public Class CheckEdit
        Inherits BaseEdit

        Public Shared ReadOnly IsCheckedProperty As DependencyProperty = Reg(Of Boolean?)("IsChecked", GetType(CheckEdit), False, Sub(d, e) CType(d, CheckEdit).MarcaCambiada(), dosVias:=True)
        Public Shared ReadOnly ContentProperty As DependencyProperty = Reg(Of Object)("Content", GetType(CheckEdit))

        Public Sub New()
            Dim cb As New CheckBox
            cb.SetBinding(Primitives.ToggleButton.IsCheckedProperty, Enlace("IsChecked", BindingMode.TwoWay))
            cb.SetBinding(ContentControl.ContentProperty, Enlace("Content"))
            cb.SetBinding(UIElement.IsEnabledProperty, New Binding("IsReadOnly") With {.Source = Me, .Converter = New Negacion})
            EditValue = False
            EstableceHijo(cb)
        End Sub

        Public Property IsChecked As Boolean?
            Get
                Return CType(GetValue(IsCheckedProperty), Boolean?)
            End Get
            Set(value As Boolean?)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property
        Public Property Content As Object
            Get
                Return GetValue(ContentProperty)
            End Get
            Set(value As Object)
                SetValue(ContentProperty, value)
            End Set
        End Property

        Public Event Checked As RoutedEventHandler
        Public Event Unchecked As RoutedEventHandler

        Private Sub MarcaCambiada()
            If Not Equals(EditValue, IsChecked) Then
                ' Un cambio cancelado devuelve la casilla al valor que tenía.
                If Not PermiteCambio(IsChecked) Then
                    IsChecked = If(EditValue Is Nothing, CType(Nothing, Boolean?), CBool(EditValue))
                    Exit Sub
                End If
                EditValue = IsChecked
            End If
            If IsChecked = True Then
                RaiseEvent Checked(Me, New RoutedEventArgs)
            ElseIf IsChecked = False Then
                RaiseEvent Unchecked(Me, New RoutedEventArgs)
            End If
        End Sub

        Protected Overrides Sub OnEditValueChanged(anterior As Object, nuevo As Object)
            Dim v As Boolean? = If(nuevo Is Nothing, CType(Nothing, Boolean?), CBool(nuevo))
            If Not Equals(IsChecked, v) Then IsChecked = v
        End Sub
    End Class

    Public MustInherit Class BaseEditStyleSettings
        Inherits DependencyObject
    End Class

    Public Class RadioListBoxEditStyleSettings
        Inherits BaseEditStyleSettings
    End Class

    Public Class ListBoxEditItem
        Inherits ListBoxItem
    End Class

    ''' <summary>Lista de elementos declarados como contenido; EditValue es el elemento elegido.</summary>
    <ContentProperty("Items")>
    Public Class ListBoxEdit
        Inherits BaseEdit

        Public Shared ReadOnly SelectedIndexProperty As DependencyProperty = Reg(Of Integer)("SelectedIndex", GetType(ListBoxEdit), -1, dosVias:=True)
        Private ReadOnly _lista As New ListBox

        Public Sub New()
            _lista.SetBinding(Primitives.Selector.SelectedIndexProperty, Enlace("SelectedIndex", BindingMode.TwoWay))
            _lista.SetBinding(Primitives.Selector.SelectedItemProperty, Enlace("EditValue", BindingMode.TwoWay))
            AddHandler _lista.SelectionChanged, Sub() RaiseEvent SelectedIndexChanged(Me, New RoutedEventArgs)
            EstableceHijo(_lista)
        End Sub

        Public ReadOnly Property Items As ItemCollection
            Get
                Return _lista.Items
            End Get
        End Property
        Public Property SelectedIndex As Integer
            Get
                Return CInt(GetValue(SelectedIndexProperty))
            End Get
            Set(value As Integer)
                SetValue(SelectedIndexProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' StyleSettings is only stored, so in this stub a RadioListBoxEditStyleSettings does not
        ''' turn the list into radio buttons, as it does in DevExpress.
        ''' </summary>
        Public Property StyleSettings As BaseEditStyleSettings

        Public Event SelectedIndexChanged As RoutedEventHandler
    End Class

    Friend Class Negacion
        Implements IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Return Not CBool(value)
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Not CBool(value)
        End Function
    End Class

End Namespace

Namespace DevExpress.Xpf.Editors.Settings

    ''' <summary>Ajustes del editor de una columna de rejilla: crean el editor de la celda.</summary>
    Public MustInherit Class BaseEditSettings
        Inherits FrameworkContentElement
        Public Shared ReadOnly HorizontalContentAlignmentProperty As DependencyProperty = Reg(Of HorizontalAlignment)("HorizontalContentAlignment", GetType(BaseEditSettings), HorizontalAlignment.Left)
        Public Property HorizontalContentAlignment As HorizontalAlignment
            Get
                Return CType(GetValue(HorizontalContentAlignmentProperty), HorizontalAlignment)
            End Get
            Set(value As HorizontalAlignment)
                SetValue(HorizontalContentAlignmentProperty, value)
            End Set
        End Property
        Friend MustOverride Function CreaEditor() As BaseEdit
    End Class

    Public Class TextEditSettings
        Inherits BaseEditSettings
        Public Property ForegroundVoid As Brush
        Public Property TextWrapping As TextWrapping
        Friend Overrides Function CreaEditor() As BaseEdit
            Return New TextEdit With {.TextWrapping = TextWrapping, .HorizontalContentAlignment = HorizontalContentAlignment}
        End Function
    End Class

    ''' <summary>
    ''' This adds nothing to TextEditSettings here, so its cells show and edit plain text.
    ''' DevExpress draws them as clickable links.
    ''' </summary>
    Public Class HyperlinkEditSettings
        Inherits TextEditSettings
    End Class

    ''' <summary>Ajustes con botones: el botón por defecto de la celda lanza DefaultButtonClick.</summary>
    <ContentProperty("Buttons")>
    Public Class ButtonEditSettings
        Inherits TextEditSettings
        Public ReadOnly Property Buttons As New ObservableCollection(Of ButtonInfo)
        Public Property AllowDefaultButton As Boolean? = True
        Public Property ShowDefaultButton As Boolean = True
        Public Property IsTextEditable As Boolean = True

        Public Event DefaultButtonClick As RoutedEventHandler

        Friend Sub PulsaDefecto(origen As Object)
            RaiseEvent DefaultButtonClick(origen, New RoutedEventArgs)
        End Sub

        Friend ReadOnly Property ConBotonDefecto As Boolean
            Get
                Return AllowDefaultButton <> False AndAlso ShowDefaultButton
            End Get
        End Property

        Friend Overrides Function CreaEditor() As BaseEdit
            Dim be = PreparaEditor(New ButtonEdit)
            Return be
        End Function

        Friend Function PreparaEditor(be As ButtonEdit) As ButtonEdit
            be.TextWrapping = TextWrapping
            be.IsTextEditable = IsTextEditable
            be.AllowDefaultButton = ConBotonDefecto
            For Each b In Buttons
                be.Buttons.Add(b)
            Next
            AddHandler be.DefaultButtonClick, Sub(s, e) PulsaDefecto(s)
            Return be
        End Function
    End Class

    Public Class ComboBoxEditSettings
        Inherits ButtonEditSettings
        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = Reg(Of IEnumerable)("ItemsSource", GetType(ComboBoxEditSettings))
        Public Property ItemsSource As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property
        Public Property DisplayMember As String
        Public Property ValueMember As String
        Friend Overrides Function CreaEditor() As BaseEdit
            ' This skips PreparaEditor, so in this stub the combo cell editor gets none of the
            ' Buttons, IsTextEditable or DefaultButtonClick settings. ItemsSource is copied only
            ' once, when the editor is created, and CreaCelda also draws no buttons for these
            ' settings. In DevExpress a combo column shows its buttons.
            Return New ComboBoxEdit With {.ItemsSource = ItemsSource, .DisplayMember = DisplayMember, .ValueMember = ValueMember}
        End Function
    End Class

End Namespace

Namespace DevExpress.Xpf.Editors.Themes

    Public Enum EditorThemeKeys
        DefaultForeground
    End Enum

    ''' <summary>Clave de recurso del tema de los editores.</summary>
    Public Class EditorThemeKeyExtension
        Inherits ComponentResourceKey
        Private _clave As EditorThemeKeys
        Public Sub New()
            TypeInTargetAssembly = GetType(EditorThemeKeyExtension)
        End Sub
        Public Property ResourceKey As EditorThemeKeys
            Get
                Return _clave
            End Get
            Set(value As EditorThemeKeys)
                _clave = value
                MyBase.ResourceId = value
            End Set
        End Property
    End Class

End Namespace
