' Stand-in for the DevExpress WPF v23.2 controls (core): DXWindow, DXMessageBox, DXSplashScreen, themes, DXTabControl, and the few Utils/Mvvm types the program uses.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Namespace DevExpress.Xpf.Core

    ''' <summary>Ventana de la aplicación; una Window de WPF.</summary>
    Public Class DXWindow
        Inherits Window
    End Class

    ''' <summary>Cuadro de mensaje; muestra un MessageBox de WPF.</summary>
    Public NotInheritable Class DXMessageBox
        Private Sub New()
        End Sub
        ''' <summary>
        ''' Every Show overload here forwards to the plain WPF MessageBox, so no theme applies to
        ''' the box, unlike the library, which shows a themed DevExpress message window.
        ''' </summary>
        Public Shared Function Show(texto As String) As MessageBoxResult
            Return MessageBox.Show(texto)
        End Function
        Public Shared Function Show(texto As String, titulo As String) As MessageBoxResult
            Return MessageBox.Show(texto, titulo)
        End Function
        Public Shared Function Show(texto As String, titulo As String, botones As MessageBoxButton) As MessageBoxResult
            Return MessageBox.Show(texto, titulo, botones)
        End Function
        Public Shared Function Show(texto As String, titulo As String, botones As MessageBoxButton, icono As MessageBoxImage) As MessageBoxResult
            Return MessageBox.Show(texto, titulo, botones, icono)
        End Function
    End Class

    Public Enum SplashScreenClosingMode
        [Default]
    End Enum

    ''' <summary>
    ''' Pantalla de espera: una ventana del tipo indicado que vive en su propio hilo, para que se
    ''' vea mientras el hilo de la interfaz trabaja. SetState pone el estado como DataContext.
    ''' </summary>
    Public NotInheritable Class DXSplashScreen
        Private Shared _ventana As Window
        Private Shared ReadOnly _cerrojo As New Object

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property IsActive As Boolean
            Get
                SyncLock _cerrojo
                    Return _ventana IsNot Nothing
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' In this stub the owner and closingMode arguments are ignored, so the splash window has
        ''' no owner and stays open until Close is called, unlike the library, which can tie the
        ''' splash screen to its owner window.
        ''' </summary>
        Public Shared Sub Show(Of T As New)(Optional startLocation As WindowStartupLocation = WindowStartupLocation.CenterScreen, Optional owner As Object = Nothing, Optional closingMode As SplashScreenClosingMode = SplashScreenClosingMode.Default)
            If IsActive Then Throw New InvalidOperationException("La pantalla de espera ya está abierta.")
            Dim lista As New ManualResetEvent(False)
            Dim hilo As New Thread(
                Sub()
                    Try
                        Dim contenido As Object = New T()
                        Dim w = TryCast(contenido, Window)
                        If w Is Nothing Then w = New Window With {.Content = contenido, .SizeToContent = SizeToContent.WidthAndHeight, .WindowStyle = WindowStyle.None, .ResizeMode = ResizeMode.NoResize}
                        w.WindowStartupLocation = startLocation
                        w.ShowInTaskbar = False
                        w.Topmost = True
                        AddHandler w.Closed, Sub() Dispatcher.CurrentDispatcher.BeginInvokeShutdown(DispatcherPriority.Background)
                        SyncLock _cerrojo
                            _ventana = w
                        End SyncLock
                        w.Show()
                    Finally
                        lista.Set()
                    End Try
                    If _ventana IsNot Nothing Then Dispatcher.Run()
                End Sub)
            hilo.SetApartmentState(ApartmentState.STA)
            hilo.IsBackground = True
            hilo.Start()
            lista.WaitOne()
        End Sub

        Public Shared Sub SetState(estado As Object)
            Dim w = _ventana
            If w Is Nothing Then Exit Sub
            w.Dispatcher.BeginInvoke(Sub() w.DataContext = estado)
        End Sub

        Public Shared Sub Close()
            Dim w As Window
            SyncLock _cerrojo
                w = _ventana
                _ventana = Nothing
            End SyncLock
            If w IsNot Nothing Then w.Dispatcher.BeginInvoke(Sub() w.Close())
        End Sub
    End Class

    ''' <summary>Tema de la aplicación: el nombre se propaga por ThemeManager.ThemeName a las ventanas abiertas.</summary>
    Public NotInheritable Class ApplicationThemeHelper
        Private Sub New()
        End Sub
        Private Shared _tema As String

        Public Shared Property ApplicationThemeName As String
            Get
                Return _tema
            End Get
            Set(value As String)
                _tema = value
                UpdateApplicationThemeName()
            End Set
        End Property

        ''' <summary>
        ''' In this stub the name goes only to windows open at the moment of the call, and setting
        ''' it loads no theme resources, unlike the library, which restyles the whole application
        ''' with the named theme.
        ''' </summary>
        Public Shared Sub UpdateApplicationThemeName()
            If Application.Current Is Nothing Then Exit Sub
            For Each w As Window In Application.Current.Windows
                ThemeManager.SetThemeName(w, _tema)
            Next
        End Sub
    End Class

    Public NotInheritable Class ThemeManager
        Private Sub New()
        End Sub
        ''' <summary>
        ''' This property only stores a string that child elements inherit; no theme styles or
        ''' resources are loaded from it, unlike the library's ThemeManager.ThemeName, which applies
        ''' the theme.
        ''' </summary>
        Public Shared ReadOnly ThemeNameProperty As DependencyProperty = RegAdjunta(Of String)("ThemeName", GetType(ThemeManager), heredable:=True)
        Public Shared Function GetThemeName(d As DependencyObject) As String
            Return CStr(d.GetValue(ThemeNameProperty))
        End Function
        Public Shared Sub SetThemeName(d As DependencyObject, valor As String)
            d.SetValue(ThemeNameProperty, valor)
        End Sub
    End Class

    Public Class DXTabControl
        Inherits TabControl
    End Class

    Public Class DXTabItem
        Inherits TabItem
    End Class

    ''' <summary>Imagen de la colección Office 2013 del ensamblado de imágenes (ruta relativa a él).</summary>
    <MarkupExtensionReturnType(GetType(BitmapImage))>
    Public Class DXImageOffice2013SourceExtension
        Inherits MarkupExtension
        Public Sub New(imagen As String)
            Me.Image = imagen
        End Sub
        Public Property Image As String
        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            ' "Images/Actions/X.png" se sirve desde la carpeta Office2013 del ensamblado de imágenes.
            Dim ruta = Image.TrimStart("/"c)
            ruta = ruta.Substring(ruta.IndexOf("/"c) + 1)
            Return New BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/Office2013/" & ruta))
        End Function
    End Class

End Namespace

Namespace DevExpress.Utils
    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum
End Namespace

Namespace DevExpress.XtraEditors.DXErrorProvider
    Public Enum ErrorType
        Critical
    End Enum
End Namespace

Namespace DevExpress.Mvvm

    Public Class DelegateCommand(Of T)
        Implements ICommand
        Private ReadOnly _ejecuta As Action(Of T)
        Private ReadOnly _puede As Func(Of T, Boolean)

        Public Sub New(ejecuta As Action(Of T), Optional puedeEjecutar As Func(Of T, Boolean) = Nothing)
            _ejecuta = ejecuta
            _puede = puedeEjecutar
        End Sub

        ''' <summary>
        ''' In this stub CanExecuteChanged is raised only through CommandManager.RequerySuggested
        ''' and RaiseCanExecuteChanged does not exist, unlike the library's DelegateCommand, which
        ''' offers that method.
        ''' </summary>
        Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
            AddHandler(value As EventHandler)
                AddHandler CommandManager.RequerySuggested, value
            End AddHandler
            RemoveHandler(value As EventHandler)
                RemoveHandler CommandManager.RequerySuggested, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As EventArgs)
            End RaiseEvent
        End Event

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return _puede Is Nothing OrElse _puede(CType(parameter, T))
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            _ejecuta(CType(parameter, T))
        End Sub
    End Class

    Public MustInherit Class BindableBase
        Implements ComponentModel.INotifyPropertyChanged
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

End Namespace

Namespace DevExpress.Mvvm.UI.Interactivity

    ''' <summary>Comportamiento que se engancha a un elemento mediante Interaction.Behaviors.</summary>
    Public MustInherit Class Behavior
        Inherits DependencyObject
        Public ReadOnly Property AssociatedObject As DependencyObject
            Get
                Return _asociado
            End Get
        End Property
        Private _asociado As DependencyObject

        Public Sub Attach(obj As DependencyObject)
            _asociado = obj
            OnAttached()
        End Sub

        Public Sub Detach()
            OnDetaching()
            _asociado = Nothing
        End Sub

        Protected Overridable Sub OnAttached()
        End Sub
        Protected Overridable Sub OnDetaching()
        End Sub
    End Class

    Public MustInherit Class Behavior(Of T As DependencyObject)
        Inherits Behavior
        Public Shadows ReadOnly Property AssociatedObject As T
            Get
                Return CType(MyBase.AssociatedObject, T)
            End Get
        End Property
    End Class

    Public Class BehaviorCollection
        Inherits ObservableCollection(Of Behavior)
        Private ReadOnly _dueño As DependencyObject
        Friend Sub New(dueño As DependencyObject)
            _dueño = dueño
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As Behavior)
            MyBase.InsertItem(index, item)
            item.Attach(_dueño)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Detach()
            MyBase.RemoveItem(index)
        End Sub
    End Class

    Public NotInheritable Class Interaction
        Private Sub New()
        End Sub
        ' Registrada con otro nombre para que el lector de XAML no la lea directamente y pase por GetBehaviors, que crea la colección.
        Private Shared ReadOnly BehaviorsPropertyKey As DependencyPropertyKey = DependencyProperty.RegisterAttachedReadOnly("BehaviorsInterno", GetType(BehaviorCollection), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared ReadOnly BehaviorsProperty As DependencyProperty = BehaviorsPropertyKey.DependencyProperty

        Public Shared Function GetBehaviors(d As DependencyObject) As BehaviorCollection
            Dim c = CType(d.GetValue(BehaviorsProperty), BehaviorCollection)
            If c Is Nothing Then
                c = New BehaviorCollection(d)
                d.SetValue(BehaviorsPropertyKey, c)
            End If
            Return c
        End Function
    End Class

End Namespace
