Imports System.ServiceModel
Imports System.Security.Cryptography
Imports PelroNix.ServicioWCFSolderelExterno
Imports PKICOAS.PKI_SOLDEREL
Imports Xunit

''' <summary>The program's service proxy against the college's stand-in, read as its callers read the answers.</summary>
Public Class ServicioWCFTests
    Implements IClassFixture(Of Colegio)

    Private ReadOnly Colegio As Colegio

    Public Sub New(Colegio As Colegio)
        Me.Colegio = Colegio
        bdCOASVD.Utilidades.bdSOLDEREL = Colegio.BaseDatos
    End Sub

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

    ' dxwInicio: the authenticator, the user and his hashed password give the database, read by EstableceBdSOLDEREL as JSON.
    <Fact>
    Public Sub LoginDaLaBaseDeDatosDelColegio()
        Dim cli = Colegio.Cliente()
        Dim iU As Integer? = Nothing, serr As String = ""
        Dim sbd = cli.aaaa(EnlacePKI.ObtieneAutenticador(cli, 1), Colegio.NIF, tsl5.crypt.SHA1("GarsaNor." & Colegio.Contraseña), "1.0", iU, serr)
        Assert.Equal("", serr)
        Dim bbdd = Text.Json.JsonSerializer.Deserialize(Of tsl5.Datos.BBDD)(sbd, New Text.Json.JsonSerializerOptions With {.IncludeFields = True})
        Assert.Equal(Colegio.BaseDatos.Servidor, bbdd.Servidor)
        Assert.Equal(Colegio.BaseDatos.DataBase, bbdd.DataBase)
    End Sub

    ' A wrong password or an authenticator not made with the service's clock is answered with the message that dxwInicio shows.
    <Fact>
    Public Sub LoginErroneoDaElMensajeDelServicio()
        Dim cli = Colegio.Cliente()
        Dim iU As Integer? = Nothing, serr As String = ""
        cli.aaaa(EnlacePKI.ObtieneAutenticador(cli, 1), Colegio.NIF, tsl5.crypt.SHA1("GarsaNor.otra"), "1.0", iU, serr)
        Assert.Equal("Usuario o contraseña incorrectos", serr)
        Dim au = EnlacePKI.ObtieneAutenticador(cli, 1)
        au(2) = au(2) Xor CByte(1)
        cli.aaaa(au, Colegio.NIF, tsl5.crypt.SHA1("GarsaNor." & Colegio.Contraseña), "1.0", iU, serr)
        Assert.Equal("Autenticador no válido", serr)
    End Sub

    ' EnlacePKI.CompruebaNTLyNRL: 15 characters, the work's NTL before the dot, a new number each call.
    <Fact>
    Public Sub ObtieneNRLDaUnNumeroNuevoDelTrabajo()
        Dim bd = Colegio.Conexion()
        Dim doc As New bdCOASVD.Documentos With {.Trabajos = New bdCOASVD.Trabajos With {.DescripcionTrabajo = "Vivienda"}}
        bd.Documentos.AddObject(doc)
        bd.SaveChanges()
        Dim cli = Colegio.Cliente()
        Dim mens As String = ""
        Dim nrl1 = cli.ObtieneNRL(EnlacePKI.ObtieneAutenticador(cli, 1), 1, "0001", doc.idDocumento, "", 0, mens)
        Dim nrl2 = cli.ObtieneNRL(EnlacePKI.ObtieneAutenticador(cli, 1), 1, "0001", doc.idDocumento, "", 0, mens)
        Assert.Equal("", mens)
        Assert.Equal(15, nrl1.Length)
        Assert.Equal(nrl1.Split("."c)(0), nrl2.Split("."c)(0))
        Assert.NotEqual(nrl1, nrl2)
    End Sub

    ' Envios and Recepcion compare the service's hash of the member's FTP file with PKI_SOLDEREL.CalcularHashSHA256 of theirs.
    <Fact>
    Public Sub SHA256FicheroEsElDelFicheroDelColegiado()
        Dim local = IO.Path.GetTempFileName()
        IO.File.WriteAllText(local, "contenido")
        IO.File.Copy(local, IO.Path.Combine(Colegio.Carpeta, "FTP", Colegio.NIF, "PAGADOS", "F1.pdf"))
        Dim cli = Colegio.Cliente()
        Assert.Equal(CalcularHashSHA256(local), cli.SHA256Fichero(EnlacePKI.ObtieneAutenticador(cli, 1), Colegio.NIF, "\PAGADOS\F1.pdf"))
        Assert.Equal("", cli.SHA256Fichero(EnlacePKI.ObtieneAutenticador(cli, 1), Colegio.NIF, "NOHAY.fco"))
        IO.File.Delete(local)
    End Sub

    ' EnlacePKI.GeneraCertificado: the member's precertificate, with the key the college gave him, comes back issued by the
    ' college's root and valid for EnlacePKI.dv; a wrong key gets the service's message.
    <Fact>
    Public Sub ObtieneCertificadoG2EmiteUnCertificadoDeLaRaiz()
        Dim pre As Byte() = Nothing, crc As String = "", mens As String = ""
        Dim nuevo = DatosCertificado.CrearPrecertificado("García López, Ana DI=" & Colegio.NIF & " N=1234", "clave", pre)
        Dim cli = Colegio.Cliente()
        cli.ObtieneCertificadoG2(EnlacePKI.ObtieneAutenticador(cli, 1), "0001", "OTRA", "1234", pre, Hex(pre), crc, mens, Nothing)
        Assert.Equal("La clave para la generación del certificado no es correcta", mens)
        Dim cert = cli.ObtieneCertificadoG2(EnlacePKI.ObtieneAutenticador(cli, 1), "0001", "CLAVE-1234", "1234", pre, Hex(pre), crc, mens, Nothing)
        Assert.Equal("", mens)
        Assert.Equal(Hex(cert), crc)
        nuevo.CompletarCertificado(cert)
        Dim motivo As String = Nothing
        Assert.True(nuevo.EsValido(EnlacePKI.dv(PoliticasCertEnum.FirmaEnTrabajosColegiados, Date.Now), motivo), motivo)
    End Sub

    Private Shared Function Hex(Datos As Byte()) As String
        Return BitConverter.ToString(New SHA1CryptoServiceProvider().ComputeHash(Datos)).Replace("-", "")
    End Function

End Class
