' Stand-in for the maker's WPF framework tsWPF: its windows for login, splash and task progress.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports DevExpress.Xpf.Editors

Namespace tsWPF

    ''' <summary>Login window: user and password; Cancelar stays True unless the user accepts.</summary>
    Public Class dxwIdentificacion
        Inherits Window

        Public teUsuario As New TextEdit
        Public pbeContrasenna As New PasswordBoxEdit
        Public Cancelar As Boolean = True
        Private ReadOnly tbVersion As New TextBlock With {.Margin = New Thickness(0, 8, 0, 0), .Opacity = 0.7}

        Public Property Version As String
            Get
                Return tbVersion.Text
            End Get
            Set(value As String)
                tbVersion.Text = value
            End Set
        End Property

        ''' <summary>UrlContraseña is the page where the user gets a new password.</summary>
        Public Sub New(UrlContraseña As String)
            Title = "Identificación"
            SizeToContent = SizeToContent.WidthAndHeight
            ResizeMode = ResizeMode.NoResize
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            Dim enlace As New Hyperlink(New Run("¿Ha olvidado su contraseña?"))
            AddHandler enlace.Click, Sub() Process.Start(UrlContraseña)
            Dim btAceptar As New Button With {.Content = "Aceptar", .IsDefault = True, .Width = 80, .Margin = New Thickness(0, 0, 6, 0)}
            Dim btCancelar As New Button With {.Content = "Cancelar", .IsCancel = True, .Width = 80}
            AddHandler btAceptar.Click, Sub()
                                            Cancelar = False
                                            DialogResult = True
                                        End Sub
            Dim botones As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 10, 0, 0)}
            botones.Children.Add(btAceptar)
            botones.Children.Add(btCancelar)
            Dim panel As New StackPanel With {.Margin = New Thickness(16), .Width = 280}
            panel.Children.Add(New TextBlock With {.Text = "Usuario"})
            panel.Children.Add(teUsuario)
            panel.Children.Add(New TextBlock With {.Text = "Contraseña", .Margin = New Thickness(0, 6, 0, 0)})
            panel.Children.Add(pbeContrasenna)
            panel.Children.Add(New TextBlock(enlace) With {.Margin = New Thickness(0, 6, 0, 0)})
            panel.Children.Add(botones)
            panel.Children.Add(tbVersion)
            Content = panel
            AddHandler Loaded, Sub() teUsuario.Focus()
        End Sub
    End Class

    ''' <summary>Splash shown while a long step runs; it shows the state text it is given.</summary>
    Public Class SplashScreenJalberen
        Inherits Window

        Public Sub New()
            WindowStyle = WindowStyle.None
            ResizeMode = ResizeMode.NoResize
            SizeToContent = SizeToContent.WidthAndHeight
            ShowInTaskbar = False
            Topmost = True
            Dim estado As New TextBlock With {.Margin = New Thickness(0, 8, 0, 0)}
            estado.SetBinding(TextBlock.TextProperty, New Data.Binding)
            Dim panel As New StackPanel With {.Margin = New Thickness(24), .MinWidth = 280}
            panel.Children.Add(New TextBlock With {.Text = "Cargando...", .FontSize = 16})
            panel.Children.Add(estado)
            panel.Children.Add(New ProgressBar With {.IsIndeterminate = True, .Height = 8, .Margin = New Thickness(0, 8, 0, 0)})
            Content = New Border With {.BorderThickness = New Thickness(1), .BorderBrush = Media.Brushes.Gray, .Child = panel}
        End Sub
    End Class

    ''' <summary>The work that a VentanaProgreso runs.</summary>
    Public Interface IVentanaProgreso
        ''' <summary>Runs the tasks on the worker's thread, reporting TareaProgreso objects and watching CancellationPending.</summary>
        Sub IniciarTareas(Worker As BackgroundWorker)
        ''' <summary>The user asked to cancel; True lets the window cancel the worker.</summary>
        Function Cancelar() As Boolean
    End Interface

    ''' <summary>One step of a long job, as reported to a VentanaProgreso.</summary>
    Public Class TareaProgreso
        Public Property id As Integer
        Public Property Descripcion As String
        Public Property FechaInicio As Date
        ''' <summary>Percent done of this step.</summary>
        Public Property Progreso As Integer
    End Class

    ''' <summary>
    ''' Modal window that runs IVentana.IniciarTareas on a BackgroundWorker when shown, lists the reported steps with
    ''' their progress, offers Cancelar, and closes by itself when the work ends (an error is left in MensajeError).
    ''' </summary>
    Public Class VentanaProgreso
        Inherits Window

        Public IVentana As IVentanaProgreso
        Public MensajeError As String = ""
        Private ReadOnly Worker As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
        Private ReadOnly Barra As New ProgressBar With {.Height = 18, .Maximum = 100, .Margin = New Thickness(0, 8, 0, 8)}
        Private ReadOnly Pasos As New StackPanel
        Private ReadOnly Lineas As New Dictionary(Of Integer, TextBlock)
        Private ReadOnly btCancelar As New Button With {.Content = "Cancelar", .Width = 80, .HorizontalAlignment = HorizontalAlignment.Right}

        Public Sub New()
            Width = 460
            SizeToContent = SizeToContent.Height
            ResizeMode = ResizeMode.NoResize
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            Dim panel As New StackPanel With {.Margin = New Thickness(12)}
            panel.Children.Add(Pasos)
            panel.Children.Add(Barra)
            panel.Children.Add(btCancelar)
            Content = panel
            AddHandler btCancelar.Click, Sub() PideCancelar()
            AddHandler Worker.DoWork, Sub(s, e)
                                          IVentana.IniciarTareas(Worker)
                                          e.Cancel = Worker.CancellationPending
                                      End Sub
            AddHandler Worker.ProgressChanged, AddressOf Progreso
            AddHandler Worker.RunWorkerCompleted, Sub(s, e)
                                                      If e.Error IsNot Nothing Then MensajeError = e.Error.Message
                                                      Close()
                                                  End Sub
            AddHandler Loaded, Sub() Worker.RunWorkerAsync()
        End Sub

        Private Sub Progreso(sender As Object, e As ProgressChangedEventArgs)
            Barra.Value = Math.Max(0, Math.Min(100, e.ProgressPercentage))
            Dim t = TryCast(e.UserState, TareaProgreso)
            If t Is Nothing Then Return
            Dim linea As TextBlock = Nothing
            If Not Lineas.TryGetValue(t.id, linea) Then
                linea = New TextBlock
                Lineas.Add(t.id, linea)
                Pasos.Children.Add(linea)
            End If
            linea.Text = $"{t.Descripcion} {t.Progreso}% ({(Now - t.FechaInicio).ToString("mm\:ss")})"
        End Sub

        Private Sub PideCancelar()
            If Worker.IsBusy AndAlso Not Worker.CancellationPending AndAlso IVentana.Cancelar() Then
                Worker.CancelAsync()
                btCancelar.IsEnabled = False
            End If
        End Sub

        ''' <summary>Closing the window while the work runs asks to cancel it; the window closes when the worker ends.</summary>
        Protected Overrides Sub OnClosing(e As CancelEventArgs)
            If Worker.IsBusy Then
                e.Cancel = True
                PideCancelar()
            End If
            MyBase.OnClosing(e)
        End Sub
    End Class

End Namespace
