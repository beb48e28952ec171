Imports System.ServiceModel
Imports PelroNix.ServicioWCFSolderelExterno
Imports Xunit

Public Class ServicioWCFTests

    ' The login loop (dxwInicio) tells an unreachable service apart by its CommunicationException.
    <Fact>
    Public Sub LoginSinServicioDaCommunicationException()
        Dim b As New BasicHttpBinding()
        b.Security.Mode = BasicHttpSecurityMode.None
        Dim cli As New WCFSolderelExternoClient(b, New EndpointAddress("http://127.0.0.1:9/WCFSolderelExterno"))
        Dim iU As Integer? = Nothing
        Dim serr As String = Nothing
        Assert.ThrowsAny(Of CommunicationException)(Function() cli.aaaa(New Byte() {1}, "u", "p", "1.0", iU, serr))
    End Sub

End Class
