Imports PKICOAS.PKI_SOLDEREL

''' <summary>Certificates for the tests: issued by the college's root (its key is the stand-in's raiz_g2.pfx) or by a root of no one's.</summary>
Friend Module Pki

    ''' <summary>The password of every key the tests make.</summary>
    Friend Const Clave As String = "clave"
    Friend ReadOnly Raiz As DatosCertificado = ImportaRaiz()

    Private Function ImportaRaiz() As DatosCertificado
        Dim Contraseña = "raizg2"
        Dim r = DatosCertificado.ImportarDesdeFichGeneral(IO.File.ReadAllBytes("raiz_g2.pfx"), "raiz_g2.pfx", Nothing, Contraseña, Nothing)
        SolicitarContraseña = Function(Texto) If(Texto.Contains(r.Titulo), Contraseña, Clave)
        Return r
    End Function

    ''' <summary>A certificate for Titulo, a year in force, issued by Emisor (the college's root when Nothing).</summary>
    Friend Function Emite(Titulo As String, Politicas As PoliticasCertEnum, Optional Emisor As DatosCertificado = Nothing, Optional EsCA As Boolean = False) As DatosCertificado
        Dim Precertificado As Byte() = Nothing
        Dim dc = DatosCertificado.CrearPrecertificado(Titulo, Clave, Precertificado)
        dc.CompletarCertificado(If(Emisor, Raiz).EmitirCertificado(Precertificado, "<COLEGIADO>", Date.Now.AddDays(-1), Date.Now.AddYears(1), Politicas, EsCA))
        Return dc
    End Function

    ''' <summary>A self-signed root that the college does not trust.</summary>
    Friend Function RaizAjena() As DatosCertificado
        Dim Precertificado As Byte() = Nothing
        Dim dc = DatosCertificado.CrearPrecertificado("Raiz ajena", Clave, Precertificado)
        dc.CompletarCertificado(dc.EmitirCertificado(Precertificado, "", Date.Now.AddDays(-1), Date.Now.AddYears(1), 0, True))
        Return dc
    End Function

    ''' <summary>Publishes in the college's database, as its newest RAIZ list, the root's revocation list with Revocados.</summary>
    Friend Sub Revoca(bd As bdCOASVD.COASVDEntities, ParamArray Revocados As DatosCertificado())
        Dim l = Raiz.EmitirCRL(99, Date.Now.AddMinutes(-1), Date.Now.AddDays(60), Revocados)
        bd.CRL.AddObject(New bdCOASVD.CRL With {.Codigo = "RAIZ", .CERT_ID = l.CertIDemisorHex, .Titulo = l.TituloEmisor, .Numero_CRL = 99,
            .Fecha_Creacion = l.FechaCreacion, .Fecha_Proxima_Actualizacion = l.ProximaActualizacion, .Contenedor_CRL = l.ContenedorCRLbin})
        bd.SaveChanges()
    End Sub

    ''' <summary>A new file: Base signed by Firmante, as the college signs what it returns; Pendientes are listed as co-signers who have not signed yet.</summary>
    Friend Function Firmado(Base As String, Firmante As DatosCertificado, Tipo As String, ParamArray Pendientes As DatosCertificado()) As String
        Dim Fichero = IO.Path.GetTempFileName()
        Dim Firmantes = {New DatosFirmante(Firmante, True, False, True)}.Concat(Pendientes.Select(Function(p) New DatosFirmante(p, False, False, False))).ToArray()
        Dim Bloque = Firmar(Base, "PRUEBA", "Fichero de prueba", Firmantes, Nothing, Nothing)
        CrearFichFirmado(Base, Tipo, Bloque, Nothing, Nothing, Nothing, Fichero, Nothing, Nothing, True)
        Return Fichero
    End Function

End Module
