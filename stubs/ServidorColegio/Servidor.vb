' Stand-in for the college's servers: its WCF service (ServicioColegio), its members' FTP server (Socios) and the revocation lists of its root, on this machine.
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports System.ServiceModel
Imports System.Threading
Imports bdCOASVD
Imports FubarDev.FtpServer
Imports FubarDev.FtpServer.AccountManagement
Imports FubarDev.FtpServer.FileSystem.DotNet
Imports Microsoft.Extensions.DependencyInjection
Imports PelroNix.ServicioWCFSolderelExterno
Imports PKICOAS.PKI_SOLDEREL

Namespace ServidorColegio

    ''' <summary>The college's service and FTP server as its settings (appSettings of ServidorColegio.exe.config) describe them.</summary>
    Public Class Servidor
        Private Host As ServiceHost
        Private Ftp As IFtpServerHost

        Public Shared Sub Main()
            Iniciar(ConfigurationManager.AppSettings)
            Console.WriteLine("Servicio del colegio en " & ConfigurationManager.AppSettings("Direccion") & " y FTP en el puerto " & ConfigurationManager.AppSettings("PuertoFTP") & ". Ctrl+C para terminar.")
            Thread.Sleep(Timeout.Infinite)
        End Sub

        ''' <summary>
        ''' Publishes the root's revocation list in the college's database, then opens the service and the FTP server, whose
        ''' root holds a folder for each user with the folders that the program receives from.
        ''' </summary>
        Public Shared Function Iniciar(Ajustes As NameValueCollection) As Servidor
            Dim Carpeta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Ajustes("Carpeta"))
            Dim BaseDatos As New tsl5.Datos.BBDD With {.Servidor = Ajustes("Servidor"), .DataBase = Ajustes("BaseDatos")}
            Dim FicheroRaiz = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Ajustes("FicheroRaiz"))
            Dim ContraseñaRaiz = Ajustes("ContraseñaRaiz")
            Dim MensajeError As String = Nothing, Info As InfoFichGeneral = Nothing
            Dim Raiz = DatosCertificado.ImportarDesdeFichGeneral(FicheroRaiz, MensajeError, ContraseñaRaiz, Info)
            ' The root's key is opened with its password, any other key as before.
            Dim Anterior = SolicitarContraseña
            SolicitarContraseña = Function(Texto) If(Texto.Contains(Raiz.Titulo), ContraseñaRaiz, Anterior(Texto))
            Dim Crl = Publica(BaseDatos, Raiz)

            Dim s As New Servidor
            s.Host = New ServiceHost(New ServicioColegio(Ajustes, Carpeta, BaseDatos, Raiz, Crl), New Uri(Ajustes("Direccion")))
            s.Host.AddServiceEndpoint(GetType(IWCFSolderelExterno), New BasicHttpBinding With {.MaxReceivedMessageSize = 2097152}, "")
            s.Host.Open()
            ' Mono's ServiceHost.Open leaves a transaction of its own as the thread's ambient one; the stand-in's callers have none.
            Transactions.Transaction.Current = Nothing

            Dim Raices = Path.Combine(Carpeta, "FTP")
            For Each Usuario In Ajustes.AllKeys.Where(Function(k) k.StartsWith("Usuario.")).Select(Function(k) k.Substring(8))
                For Each Recibidos In {"PAGADOS", "FACTURAS", "NOTASVISADO", "ORIGINALES", "AVISOSCOBRO"}
                    Directory.CreateDirectory(Path.Combine(Raices, Usuario, Recibidos))
                Next
            Next
            Dim Servicios As New ServiceCollection()
            Servicios.Configure(Of DotNetFileSystemOptions)(Sub(o) o.RootPath = Raices)
            Servicios.Configure(Of FtpServerOptions)(Sub(o)
                                                         o.ServerAddress = "127.0.0.1"
                                                         o.Port = CInt(Ajustes("PuertoFTP"))
                                                     End Sub)
            Servicios.AddFtpServer(Sub(b) b.UseDotNetFileSystem().UseRootPerUser())
            Servicios.AddSingleton(Of IMembershipProvider)(New Socios(Ajustes))
            s.Ftp = Servicios.BuildServiceProvider().GetRequiredService(Of IFtpServerHost)()
            s.Ftp.StartAsync(CancellationToken.None).Wait()
            Return s
        End Function

        ''' <summary>
        ''' The root's revocation list (its revoked certificates: the certificadosrelacionados rows with FechaRevocacion), in force
        ''' since the root is, under each code that the program's validation reads (EnlacePKI.dv): the stand-in's only CA is its
        ''' root. A new database also gets the certificate of the college's digital registry, that the program encrypts for.
        ''' </summary>
        Private Shared Function Publica(BaseDatos As tsl5.Datos.BBDD, Raiz As DatosCertificado) As DatosCRL
            Dim bd = Utilidades.NuevaConexion(BaseDatos)
            If Not bd.CertificadosPublicos.Any(Function(c) c.Codigo = "REGENTDIG") Then
                ' Its key is not kept: the stand-in opens nothing that is sent to it.
                Dim Precertificado As Byte() = Nothing
                DatosCertificado.CrearPrecertificado("Registro de entrada digital del Colegio (pruebas)", Guid.NewGuid.ToString, Precertificado)
                Dim Registro = ContenedorClavesBinAdatosCertificado(Raiz.EmitirCertificado(Precertificado, "REGENTDIG", Raiz.ValidoDesde, Raiz.ValidoHasta, PoliticasCertEnum.NORMAL, False))
                bd.CertificadosPublicos.AddObject(New CertificadosPublicos With {.CERT_ID = Registro.CertIDhex, .Codigo = "REGENTDIG", .Titulo = Registro.Titulo,
                    .TipoContenido = Registro.TipoContenido, .FechaCreacion = Date.Now, .FechaValidez = Registro.ValidoDesde, .FechaCaducidad = Registro.ValidoHasta,
                    .ContenedorClaves = Registro.ContenedorClavesBin})
            End If
            Dim Revocados = bd.certificadosrelacionados.Where(Function(c) c.FechaRevocacion IsNot Nothing AndAlso c.Contenedor IsNot Nothing).ToList.
                Select(Function(c) ContenedorClavesBinAdatosCertificado(c.Contenedor)).ToArray
            Dim Crl = Raiz.EmitirCRL(bd.CRL.Count + 1, Raiz.ValidoDesde, Date.Now.AddDays(30), Revocados)
            For Each Codigo In {"RAIZ", "RAIZ-G2", "CA-COLEGIO", "CA-COLEGIADOS", "CA-EXTERNOS"}
                bd.CRL.AddObject(New CRL With {.Codigo = Codigo, .CERT_ID = Crl.CertIDemisorHex, .Titulo = Crl.TituloEmisor, .Tipo_Contenido = Crl.TipoContenidoEmisor,
                    .Numero_CRL = CInt(Crl.NumeroCRL), .Fecha_Creacion = Crl.FechaCreacion, .Fecha_Proxima_Actualizacion = Crl.ProximaActualizacion, .Contenedor_CRL = Crl.ContenedorCRLbin})
            Next
            bd.SaveChanges()
            Return Crl
        End Function

        Public Sub Detener()
            Ftp.StopAsync(CancellationToken.None).Wait()
            Host.Close()
        End Sub

    End Class

End Namespace
