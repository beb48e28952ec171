' Sets up the WPF application: startup switches the thread culture to Spanish (Spain) and
' refreshes the DevExpress theme, reporting failures in a message box, and unhandled dispatcher
' exceptions are logged through LogErrores and shown with their stack trace.
Imports System.Windows.Threading
Class Application
    Inherits System.Windows.Application
    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            ' A new AssemblyInfo for the running assembly is built on every read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property

    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs)
        Try
            ' Only this thread's formatting culture changes, so for example decimals are written
            ' with a comma.
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture("es-ES")
            DevExpress.Xpf.Core.ApplicationThemeHelper.UpdateApplicationThemeName()
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.Message + vbCrLf, "En application_startup")
        End Try


    End Sub

    Private Sub App_DispatcherUnhandledException(ByVal sender As System.Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        LogErrores("App_DispatcherUnhandledException", e.Exception)
        MsgBox("error :" + e.Exception.Message + vbCrLf + e.Exception.StackTrace)
    End Sub

End Class
