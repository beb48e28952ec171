Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports PelroNix.ServicioWCFSolderelExterno

''' <summary>
''' The college's stand-in (stubs/ServidorColegio) started in this process on free ports of 127.0.0.1, over a database and a
''' folder of its own (the tests point bdSOLDEREL at it, as the login does).
''' </summary>
Public Class Colegio
    Implements IDisposable

    ''' <summary>
    ''' The server accepts this member through the "Usuario." &amp; NIF setting. The NIF's letter
    ''' checks out as CalculoLetraCif computes it: 12345678 Mod 23 = 14, and index 14 of the letter
    ''' table is Z.
    ''' </summary>
    Public Const NIF As String = "12345678Z"
    Public Const Contraseña As String = "pelronix"
    ''' <summary>
    ''' Each fixture instance gets its own folder and database name from a new GUID, so test classes
    ''' share neither. Dispose removes both.
    ''' </summary>
    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "colegio" & Guid.NewGuid.ToString("N"))
    Public ReadOnly BaseDatos As New tsl5.Datos.BBDD With {.Servidor = "127.0.0.1", .DataBase = "T" & Guid.NewGuid.ToString("N")}
    ''' <summary>
    ''' Field initialisers run before New, so the address and its port already exist when the server
    ''' is started with them.
    ''' </summary>
    Public ReadOnly Direccion As String = "http://127.0.0.1:" & PuertoLibre() & "/WCFSolderelExterno"
    Private ReadOnly Servidor As ServidorColegio.Servidor

    Public Sub New()
        Servidor = ServidorColegio.Servidor.Iniciar(New NameValueCollection From {
            {"Direccion", Direccion}, {"PuertoFTP", PuertoLibre().ToString}, {"Carpeta", Carpeta},
            {"Servidor", BaseDatos.Servidor}, {"BaseDatos", BaseDatos.DataBase},
            {"FicheroRaiz", "raiz_g2.pfx"}, {"ContraseñaRaiz", "raizg2"},
            {"Usuario." & NIF, Contraseña}, {"ClaveCertificado." & NIF, "CLAVE-1234"}})
    End Sub

    Private Shared Function PuertoLibre() As Integer
        ' Port 0 makes the system pick a free loopback port. The listener is stopped right away so
        ' the server can bind that port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        PuertoLibre = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>The program's proxy, bound as Comun.ObtieneWCFSolderelExterno binds it.</summary>
    Public Function Cliente() As WCFSolderelExternoClient
        ' 2097152 bytes is 2 MiB. With no security, the binding matches the plain http address.
        Dim b As New BasicHttpBinding With {.MaxReceivedMessageSize = 2097152}
        b.Security.Mode = BasicHttpSecurityMode.None
        Return New WCFSolderelExternoClient(b, New EndpointAddress(Direccion))
    End Function

    Public Function Conexion() As bdCOASVD.COASVDEntities
        Return bdCOASVD.Utilidades.NuevaConexion(BaseDatos)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before its folder is deleted.
        Servidor.Detener()
        Directory.Delete(Carpeta, True)
        File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "bdCOASVD", BaseDatos.Servidor & "_" & BaseDatos.DataBase & ".xml"))
    End Sub

End Class
