' Stand-in for the college's FTP accounts: each user of the stand-in's list logs in with his NIF and the password that Comun.ConfiguraFluentFTP makes from it.
Imports System.Collections.Specialized
Imports System.Security.Claims
Imports System.Threading.Tasks
Imports FubarDev.FtpServer.AccountManagement

Namespace ServidorColegio

    Friend Class Socios
        Implements IMembershipProvider

        Private ReadOnly Ajustes As NameValueCollection

        Friend Sub New(Ajustes As NameValueCollection)
            Me.Ajustes = Ajustes
        End Sub

        Public Function ValidateUserAsync(username As String, password As String) As Task(Of MemberValidationResult) Implements IMembershipProvider.ValidateUserAsync
            If Ajustes("Usuario." & username) Is Nothing OrElse password <> tsl5.crypt.SHA1("GarsaNor." & username) Then
                Return Task.FromResult(New MemberValidationResult(MemberValidationStatus.InvalidLogin))
            End If
            Return Task.FromResult(New MemberValidationResult(MemberValidationStatus.AuthenticatedUser,
                                                              New ClaimsPrincipal(New ClaimsIdentity({New Claim(ClaimTypes.Name, username)}, "FTPCOLEGIADOS"))))
        End Function

    End Class

End Namespace
