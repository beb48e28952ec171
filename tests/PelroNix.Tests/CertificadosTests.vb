Imports System.IO
Imports PKICOAS
Imports PKICOAS.PKI_SOLDEREL
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The members' certificates and what the college signs, validated against its root and revocation lists (EnlacePKI.dv).</summary>
Public Class CertificadosTests
    Implements IClassFixture(Of Colegio)

    Private ReadOnly Colegio As Colegio

    Public Sub New(Colegio As Colegio)
        Me.Colegio = Colegio
        bdCOASVD.Utilidades.bdSOLDEREL = Colegio.BaseDatos
    End Sub

    Private Function Exportado(dc As DatosCertificado) As String
        Dim f = Path.GetTempFileName()
        dc.ExportarAfichGeneral(f, Date.Now, "EXPORTACION_ESTANDAR", "", Nothing, True, False)
        Return f
    End Function

    ' ucColegiado and GeneraCertificado: a certificate file becomes a certificadosrelacionados row of the relation.
    <Fact>
    Public Sub ImportaCertificadoAñadeElCertificadoALaRelacion()
        Dim crel As New bdCOASVD.colegiadosrelacionados With {.NIFColegiadoHijo = Colegio.NIF}
        Dim dc = Emite("García López, Ana DI=" & Colegio.NIF & " N=1234", PoliticasCertEnum.FirmaEnTrabajosColegiados)
        Dim reg = EnlacePKI.ImportaCertificado(Colegio.Conexion(), crel, New List(Of bdCOASVD.certificadosrelacionados), Exportado(dc), Colegio.NIF)
        Assert.Same(reg, crel.certificadosrelacionados.Single)
        Assert.Equal(New String() {"Ana", "García López", dc.CertIDhex, Colegio.NIF}, New String() {reg.Nombre, reg.Apellidos, reg.CERT_ID, reg.CIF})
        Assert.Equal(dc.ValidoHasta, reg.FechaCaducidad.Value)
        Assert.Equal(dc.CertIDhex, ContenedorClavesBinAdatosCertificado(reg.Contenedor).CertIDhex)
    End Sub

    ' The DNI must be the certificate's, a certificate already imported is updated in place, and a PKCS#12 file opens only with its password.
    <Fact>
    Public Sub ImportaCertificadoExigeSuDNIReusaSuFilaYLaContraseña()
        Dim crel As New bdCOASVD.colegiadosrelacionados With {.NIFColegiadoHijo = Colegio.NIF}
        Dim dc = Emite("García López, Ana DI=" & Colegio.NIF & " N=1234", PoliticasCertEnum.FirmaEnTrabajosColegiados)
        Dim f = Exportado(dc)
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() EnlacePKI.ImportaCertificado(Colegio.Conexion(), crel, New List(Of bdCOASVD.certificadosrelacionados), f, "87654321X"))
        Assert.Equal("No coinciden los documentos de identidad", ex.Message)
        Dim actual As New bdCOASVD.certificadosrelacionados With {.CERT_ID = dc.CertIDhex}
        Assert.Same(actual, EnlacePKI.ImportaCertificado(Colegio.Conexion(), crel, New List(Of bdCOASVD.certificadosrelacionados) From {actual}, f, Colegio.NIF))
        Assert.Empty(crel.certificadosrelacionados)
        ex = Assert.ThrowsAny(Of Exception)(Function() EnlacePKI.ImportaCertificado(Colegio.Conexion(), crel, New List(Of bdCOASVD.certificadosrelacionados), "raiz_g2.pfx", Colegio.NIF))
        Assert.StartsWith("No se puede importar el certificado de raiz_g2.pfx", ex.Message)
    End Sub

    ' dv: each CRL row of the college's database is the list that validation reads; a row without its dates is refused.
    <Fact>
    Public Sub ObtieneDatosCRLLeeLaListaDeLaBase()
        Dim fila = Colegio.Conexion().CRL.First(Function(c) c.Codigo = "CA-EXTERNOS")
        Dim l = EnlacePKI.ObtieneDatosCRL(fila)
        Assert.Equal(Raiz.CertIDhex, l.CertIDemisorHex)
        Assert.Equal(fila.Fecha_Proxima_Actualizacion.Value, l.ProximaActualizacion)
        Assert.Same(fila.Contenedor_CRL, l.ContenedorCRLbin)
        Assert.ThrowsAny(Of Exception)(Function() EnlacePKI.ObtieneDatosCRL(New bdCOASVD.CRL With {.Codigo = "RAIZ", .CERT_ID = Raiz.CertIDhex}))
    End Sub

    ' Comun.AbreAcuseRecibo: the receipt that the college signs is checked against the root and the revocation lists, and its PDF extracted beside it.
    <Fact>
    Public Sub ExtraeContenidoDeFicheroArDaElPDFDelAcuse()
        Dim acuse = Path.GetTempFileName()
        File.WriteAllText(acuse, "%PDF acuse")
        Dim ar = Firmado(acuse, Emite("Registro del Colegio (pruebas)", PoliticasCertEnum.ARQUITECTO), "ACUSE_RECIBO_1")
        EnlacePKI.ExtraeContenidoDeFicheroAr(ar)
        Assert.Equal("%PDF acuse", File.ReadAllText(Path.ChangeExtension(ar, "pdf")))
    End Sub

    ' EnlacePKI.FirmarClick signs a co-signed document one signer at a time: a block with one signature and a co-signer still pending is read.
    <Fact>
    Public Sub ExtraeContenidoDeFicheroArAceptaUnCofirmantePendiente()
        Dim acuse = Path.GetTempFileName()
        File.WriteAllText(acuse, "%PDF firmado por uno")
        Dim ar = Firmado(acuse, Emite("García López, Ana DI=" & Colegio.NIF & " N=1234", PoliticasCertEnum.ARQUITECTO), "ACUSE_RECIBO_1",
                         Emite("Pérez Ruiz, Luis DI=87654321X N=5678", PoliticasCertEnum.ARQUITECTO))
        EnlacePKI.ExtraeContenidoDeFicheroAr(ar)
        Assert.Equal("%PDF firmado por uno", File.ReadAllText(Path.ChangeExtension(ar, "pdf")))
    End Sub

    ' A receipt signed with a revoked certificate, or with one of another root, is refused and nothing is extracted.
    <Fact>
    Public Sub ExtraeContenidoDeFicheroArRechazaFirmasRevocadasOAjenas()
        Dim acuse = Path.GetTempFileName()
        File.WriteAllText(acuse, "%PDF acuse")
        Dim revocado = Emite("Revocado (pruebas)", PoliticasCertEnum.ARQUITECTO)
        Revoca(Colegio.Conexion(), revocado)
        Dim ar = Firmado(acuse, revocado, "ACUSE_RECIBO_1")
        Assert.Contains("está revocado", Assert.ThrowsAny(Of Exception)(Sub() EnlacePKI.ExtraeContenidoDeFicheroAr(ar)).Message)
        Assert.False(File.Exists(Path.ChangeExtension(ar, "pdf")))
        ar = Firmado(acuse, Emite("Ajeno (pruebas)", PoliticasCertEnum.ARQUITECTO, RaizAjena()), "ACUSE_RECIBO_1")
        Assert.Contains("no procede de una raíz de confianza", Assert.ThrowsAny(Of Exception)(Sub() EnlacePKI.ExtraeContenidoDeFicheroAr(ar)).Message)
    End Sub

    ' dv validates with the lists of each reference date, a G2 list only once it exists; without ForzarCRL, with the lists it loads.
    <Fact>
    Public Sub DvValidaConLasListasDeSuFecha()
        Dim bd = Colegio.Conexion()
        Dim revocado = Emite("Revocado mañana (pruebas)", PoliticasCertEnum.ARQUITECTO)
        Dim l = Raiz.EmitirCRL(98, Date.Now.AddDays(1), Date.Now.AddDays(61), {revocado})
        For Each Codigo In {"RAIZ", "CA-COLEGIO-G2"}
            bd.CRL.AddObject(New bdCOASVD.CRL With {.Codigo = Codigo, .CERT_ID = l.CertIDemisorHex, .Titulo = l.TituloEmisor, .Numero_CRL = 98,
                .Fecha_Creacion = l.FechaCreacion, .Fecha_Proxima_Actualizacion = l.ProximaActualizacion, .Contenedor_CRL = l.ContenedorCRLbin})
        Next
        bd.SaveChanges()
        Dim Motivo As String = Nothing
        For Each dv As Func(Of Date, DatosValidacion) In {Function(f) EnlacePKI.dv(PoliticasCertEnum.ARQUITECTO, f), Function(f) EnlacePKI.dv(bd, PoliticasCertEnum.ARQUITECTO, f, False)}
            Assert.True(revocado.EsValido(dv(Date.Now), Motivo), Motivo)
            Assert.False(revocado.EsValido(dv(Date.Now.AddDays(2)), Motivo))
            Assert.Contains("está revocado", Motivo)
            Assert.Equal(5, dv(Date.Now).CRLs.Count(Function(c) c IsNot Nothing))
        Next
    End Sub

    ' dv without a revocation list of the root in the database refuses to validate anything.
    <Fact>
    Public Sub DvSinListaDeLaRaizFalla()
        bdCOASVD.Utilidades.bdSOLDEREL = New tsl5.Datos.BBDD With {.Servidor = "127.0.0.1", .DataBase = "T" & Guid.NewGuid.ToString("N")}
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() EnlacePKI.dv(PoliticasCertEnum.ARQUITECTO, Date.Now))
        Assert.Contains("No se encuentra CRL RAIZ", ex.Message)
    End Sub

End Class
