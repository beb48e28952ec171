Imports System.IO
Imports System.IO.Compression
Imports PKICOAS
Imports PKICOAS.PKI_SOLDEREL
Imports Xunit

''' <summary>What EnlacePKI does with a document's files: the check digit of payments, encrypting for the college and unpacking what it returns.</summary>
Public Class FicherosTests
    Implements IClassFixture(Of Colegio)

    Private ReadOnly Colegio As Colegio

    Public Sub New(Colegio As Colegio)
        Me.Colegio = Colegio
        bdCOASVD.Utilidades.bdSOLDEREL = Colegio.BaseDatos
    End Sub

    ' ucDocumento: a payment reference "NNNNNN-DD" is right when DD is the check digit of its number.
    <Fact>
    Public Sub DigitoControlSOLDERELDaElDigitoDeLaReferencia()
        Assert.Equal("4b", EnlacePKI.DigitoControlSOLDEREL("123456"))
    End Sub

    Private Shared Function PublicaRegistro(bd As bdCOASVD.COASVDEntities, dc As DatosCertificado) As DatosCertificado
        bd.CertificadosPublicos.AddObject(New bdCOASVD.CertificadosPublicos With {.CERT_ID = dc.CertIDhex, .Codigo = "REGENTDIG", .Titulo = dc.Titulo,
            .FechaCreacion = Date.Now, .FechaValidez = dc.ValidoDesde, .FechaCaducidad = dc.ValidoHasta, .ContenedorClaves = dc.ContenedorClavesBin})
        bd.SaveChanges()
        Return dc
    End Function

    ' FirmayEncriptafichero: the signed file is encrypted for the college's newest digital registry certificate, which opens it.
    <Fact>
    Public Sub EncriptaFichParaSolderelCifraParaElRegistroDelColegio()
        Dim registro = PublicaRegistro(Colegio.Conexion(), Emite("Registro de entrada (pruebas)", PoliticasCertEnum.NORMAL))
        Dim fir = Path.GetTempFileName(), fco = Path.GetTempFileName(), claro = Path.GetTempFileName()
        File.WriteAllText(fir, "fichero firmado")
        EnlacePKI.EncriptaFichParaSolderel(fir, fco, "FICH_FIRMADO.TRABAJO_A_VISAR_3", {"ORIGINAL_COLEGIADO.CODIGO_POSTAL=41001"})
        Assert.NotEqual("fichero firmado", File.ReadAllText(fco))
        LeerFichEncriptado(fco, {registro}, claro)
        Assert.Equal("fichero firmado", File.ReadAllText(claro))
    End Sub

    ' A registry certificate whose issuer has published no revocation list can't be checked, so nothing is encrypted.
    <Fact>
    Public Sub EncriptaFichParaSolderelExigeLaListaDelEmisor()
        Dim ca = Emite("CA sin lista (pruebas)", 0, EsCA:=True)
        PublicaRegistro(Colegio.Conexion(), Emite("Registro de entrada (pruebas)", PoliticasCertEnum.NORMAL, ca))
        Dim fir = Path.GetTempFileName(), fco = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() EnlacePKI.EncriptaFichParaSolderel(fir, fco, "FICH_FIRMADO.TRABAJO_A_VISAR_3", {}))
        Assert.Contains("No hay lista de revocación de CA sin lista", ex.Message)
        Assert.False(File.Exists(fco))
    End Sub

    ' Comun.AbreFicheroColegio: the .fir that the college returns gives the PDF of its zip; a "0000" file is not signed and is unpacked as it is.
    <Fact>
    Public Sub ExtraeContenidoDeFicheroFirDaElPDFDelZip()
        Dim carpeta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)).FullName
        Dim zip = Path.Combine(carpeta, "N1.zip.base")
        Using z = ZipFile.Open(zip, ZipArchiveMode.Create)
            Using w As New StreamWriter(z.CreateEntry("N1.pdf").Open())
                w.Write("%PDF visado")
            End Using
        End Using
        Dim fir = Path.Combine(carpeta, "N1.fir")
        File.Move(Firmado(zip, Emite("Colegio (pruebas)", PoliticasCertEnum.ARQUITECTO), "DOCUMENTO_VISADO_1"), fir)
        Assert.Equal("%PDF visado", File.ReadAllText(EnlacePKI.ExtraeContenidoDeFicheroFir(fir)))
        File.Copy(zip, Path.Combine(carpeta, "0000N2.fir"))
        Assert.Equal(Path.Combine(carpeta, "0000N2.pdf"), EnlacePKI.ExtraeContenidoDeFicheroFir(Path.Combine(carpeta, "0000N2.fir")))
        Assert.Equal("%PDF visado", File.ReadAllText(Path.Combine(carpeta, "N1.pdf")))
    End Sub

    ' A .fir damaged on the way fails its hash: ERROR.NO_COINCIDE_HASH, upon which Comun asks for it again.
    <Fact>
    Public Sub ExtraeContenidoDeFicheroFirRechazaUnFicheroDañado()
        Dim base = Path.GetTempFileName()
        File.WriteAllText(base, "contenido del zip")
        Dim fir = Firmado(base, Emite("Colegio (pruebas)", PoliticasCertEnum.ARQUITECTO), "DOCUMENTO_VISADO_1")
        Dim datos = File.ReadAllBytes(fir)
        datos(datos.Length \ 2) = datos(datos.Length \ 2) Xor CByte(1)
        File.WriteAllBytes(fir, datos)
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() EnlacePKI.ExtraeContenidoDeFicheroFir(fir))
        Assert.True(TSException.Es(ex, "ERROR.NO_COINCIDE_HASH"), ex.Message)
    End Sub

End Class
