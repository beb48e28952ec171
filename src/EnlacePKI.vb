' Links member records in the database to the PKI library. It turns certificate files and service
' replies into certificadosrelacionados rows, and rebuilds DatosCertificado and DatosCRL objects
' from stored rows. GeneraCertificado gets a certificate from the service, exports it to a
' temporary file and passes that file through ImportaCertificado, so generated and imported
' certificates yield identical rows. It then writes the key container to
' CERTS\<NIF>_<CERT_ID>.bin, the same path ObtieneDC reads back. The Shared fields hold CRL and
' root data for the whole process.
Imports bdCOASVD.Utilidades

Imports PKICOAS
Imports PKICOAS.PKI_SOLDEREL
Imports Comun
Imports System.IO
Imports bdCOASVD

Partial Public Class EnlacePKI
    ''' <summary>
    ''' Shared, so every caller in the process sees the same CRL data; the G2 block below mirrors
    ''' these four levels.
    ''' </summary>
    Friend Shared drRaiz As DatosCRL
    Friend Shared drColegio As DatosCRL
    Friend Shared drColegiados As DatosCRL
    Friend Shared drExternos As DatosCRL

    Friend Shared drRaizG2 As DatosCRL
    Friend Shared drColegioG2 As DatosCRL
    Friend Shared drColegiadosG2 As DatosCRL
    Friend Shared drExternosG2 As DatosCRL

    Friend Shared raices() As DatosCertificado

    Friend Shared crls() As DatosCRL
    ''' <summary>
    ''' Nullable and starting as Nothing, so "not yet set" can be told apart from any real date.
    ''' </summary>
    Friend Shared FechaUltActCert As DateTime? = Nothing
    Friend Shared FechaReferenciaCert As DateTime? = Nothing


    Public Shared Sub aColegiado()
        Dim clave() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
        ' Passes a ten-byte array and the number 500 to PKI_SOLDEREL.A; the result is ignored.
        PKI_SOLDEREL.A(clave, 500, Nothing)
    End Sub


    ''' <summary>
    ''' Reads a general certificate file into the row for that certificate under crel. It reuses the
    ''' matching row from CertificadosActuales or creates one, and fails if the file's identity
    ''' document differs from DNI.
    ''' </summary>
    Friend Shared Function ImportaCertificado(bd As bdCOASVD.COASVDEntities, crel As colegiadosrelacionados,
                                              CertificadosActuales As List(Of certificadosrelacionados),
                                              Fichero As String, DNI As String) As certificadosrelacionados
        Try
            Dim hex_cn, codigo As String
            Dim srlz As String = Nothing, Passphrase As String = Nothing
            Dim inf As InfoFichGeneral = Nothing

            Dim DC As DatosCertificado = DatosCertificado.ImportarDesdeFichGeneral(Fichero, srlz, Passphrase, inf, True)

            ' Both start empty before DescomponerCNsuscriptor, whose output for them feeds the
            ' name fields and Codigo.
            hex_cn = ""
            codigo = ""
            If DNI <> DC.DocIdentidad Then
                Throw New Exception("No coinciden los documentos de identidad")
            End If
            ' Matching on CERT_ID makes re-importing the same certificate overwrite its row
            ' instead of duplicating it; a new row is attached to crel so it is saved with it.
            Dim reg As certificadosrelacionados = CertificadosActuales.FirstOrDefault(Function(x) x.CERT_ID = DC.CertIDhex)
            If reg Is Nothing Then
                reg = New certificadosrelacionados()
                crel.certificadosrelacionados.Add(reg)
            End If

            DescomponerCNsuscriptor(DC.Titulo, codigo, Nothing, hex_cn)
            ' A DNI starting with a digit or X, Y, Z, M, L or K (any case) is taken as a person,
            ' and codigo is split as "surnames, name". For example, "GARCIA LOPEZ, ANA" gives
            ' Nombre "ANA" and Apellidos "GARCIA LOPEZ". Any other start stores the whole code as
            ' Apellidos. For a person, a code without a comma makes Split(...)(1) throw, and the
            ' Catch rewraps that.
            If InStr("1234567890XxYyZzMmLlKk", DNI.Substring(0, 1)) = 0 Then
                reg.Apellidos = codigo
            Else
                reg.Nombre = codigo.Split(","c)(1).Trim
                reg.Apellidos = codigo.Split(","c)(0).Trim
            End If
            reg.Codigo = "CLG-" & hex_cn
            reg.CodigoPersonal = DC.NumPersonal
            reg.CIF = DNI
            reg.Tipo = "CERTIFICADO"
            reg.Titulo = DC.Titulo
            reg.TipoContenido = DC.TipoContenido
            reg.CERT_ID = DC.CertIDhex
            ' Creation time comes from the database server clock, not the local one.
            reg.FechaCreacion = AhoraSqlServer(bd)
            reg.FechaValidez = DC.ValidoDesde
            reg.FechaCaducidad = DC.ValidoHasta
            reg.Contenedor = DC.ContenedorClavesBin
            Return reg
        Catch ex As Exception
            ' Rewraps keeping the same message, with the original exception as inner.
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Asks the service for a new certificate of the member, authorised with the key the college gave him, or
    ''' with Renovar for the renewal of his valid certificate. A new key pair is made here (its password is asked)
    ''' and its precertificate sent, for a renewal inside a file signed with the current certificate; the issued
    ''' certificate, checked against its CRC, completes it and is kept as an imported one: a
    ''' certificadosrelacionados row under crel and its CERTS\ file. The service's message (e.g. "certificado ya
    ''' emitido") is thrown as is.
    ''' </summary>
    Friend Shared Sub GeneraCertificado(bd As COASVDEntities, Clave As String, clg As Colegiados, Renovar As Boolean, crel As colegiadosrelacionados)
        Dim WCFSolderel As ServicioWCFSolderelExterno.WCFSolderelExternoClient = Comun.ObtieneWCFSolderelExterno()
        Dim CRCRecibido As String = "", mens As String = "", Certificado As Byte(), Precertificado As Byte() = Nothing
        Dim Nuevo As DatosCertificado
        If Renovar Then
            ' The current valid signing certificate is both the one whose renewal is checked and
            ' the signer of the request.
            Dim Actual As DatosCertificado = ObtieneDCValido(clg.NIF, PoliticasCertEnum.FirmaEnTrabajosColegiados, True)
            If Not WCFSolderel.CompruebaPermisoRenovacion(ObtieneAutenticador(WCFSolderel, 1), clg.NumeroColegiado, Actual.CertIDhex, mens, Nothing, True) Then Throw New Exception(mens)
            Nuevo = DatosCertificado.CrearPrecertificado(Actual.Titulo, "", Precertificado)
            ' Validation data at the server time, shared by the signature and the signed file so
            ' both use the same policy and moment.
            Dim DVFirma As DatosValidacion = dv(PoliticasCertEnum.FirmaEnTrabajosColegiados, AhoraSqlServer(bd), True)
            Dim Bloque As Byte() = PKI_SOLDEREL.Firmar(Precertificado, "RENOVACION:" & Actual.CertIDhex, "RENOVACIÓN DEL CERTIFICADO DE " & Actual.Titulo,
                                                        {New DatosFirmante(Actual, False, False, True)}, DVFirma, Nothing)
            Dim Renovacion As Byte() = PKI_SOLDEREL.CrearFichFirmado(Precertificado, "RENOVACION_CERTIFICADO_1", Bloque, Nothing, Nothing, DVFirma)
            Certificado = WCFSolderel.ObtieneCertificadoRenovadoG2(ObtieneAutenticador(WCFSolderel, 1), Comun.NumeroInstalacion, Clave, clg.NumeroColegiado, Renovacion, ObtieneCRC(Renovacion), CRCRecibido, mens, Nothing, True)
        Else
            ' The subject title is built as "Apellidos, Nombre DI=<NIF> N=<number>" from the
            ' member's record.
            Nuevo = DatosCertificado.CrearPrecertificado(clg.Apellidos & ", " & clg.Nombre & " DI=" & clg.NIF & " N=" & clg.NumeroColegiado, "", Precertificado)
            Certificado = WCFSolderel.ObtieneCertificadoG2(ObtieneAutenticador(WCFSolderel, 1), Comun.NumeroInstalacion, Clave, clg.NumeroColegiado, Precertificado, ObtieneCRC(Precertificado), CRCRecibido, mens, Nothing)
        End If
        ' The service message is checked before the CRC, so a refusal surfaces with its own text
        ' rather than as a CRC mismatch.
        If mens <> "" Then Throw New Exception(mens)
        ' The certificate is completed only if its SHA-1 hex matches the CRC the service sent with
        ' it.
        If CRCRecibido <> ObtieneCRC(Certificado) Then Throw New Exception("El certificado recibido no es correcto. Vuelva a intentarlo.")
        Nuevo.CompletarCertificado(Certificado)
        Dim Fichero As String = tsl5.Utilidades.ObtieneFicheroAleatorio(Comun.RutaTemporal, "CCER")
        Nuevo.ExportarAfichGeneral(Fichero, AhoraSqlServer(bd), "EXPORTACION_ESTANDAR", "", Nothing, True, False)
        ' The existing rows are taken from the database for this NIF, so a certificate already
        ' stored is updated in place.
        Dim reg As certificadosrelacionados = ImportaCertificado(bd, crel, bd.certificadosrelacionados.Where(Function(s) s.CIF = clg.NIF).ToList, Fichero, clg.NIF)
        File.Delete(Fichero)
        ' Same CERTS\<CIF>_<CERT_ID>.bin name that ObtieneDC expects.
        File.WriteAllBytes(Comun.cap.RutaDatos & "CERTS\" & clg.NIF & "_" & reg.CERT_ID & ".bin", reg.Contenedor)
        ' Saved last, after the key file exists, so a stored row has its container file on disk.
        bd.SaveChanges()
    End Sub

    ''' <summary>CRC of the data exchanged with the service: its SHA-1 in hex.</summary>
    Private Shared Function ObtieneCRC(Datos As Byte()) As String
        Return BitConverter.ToString(New System.Security.Cryptography.SHA1CryptoServiceProvider().ComputeHash(Datos)).Replace("-", "")
    End Function

    ''' <summary>
    ''' Rebuilds a DatosCertificado from a stored row. The key container is read from
    ''' CERTS\&lt;CIF&gt;_&lt;CERT_ID&gt;.bin. With FicheroObligatorio False, the file is skipped
    ''' and ContenedorClavesBin is left unset, which suits uses that need only the descriptive
    ''' fields.
    ''' </summary>
    Friend Shared Function ObtieneDC(Registro As certificadosrelacionados, Optional FicheroObligatorio As Boolean = True) As DatosCertificado
        Try
            Dim DC As New DatosCertificado()
            DC.CertIDhex = Registro.CERT_ID
            Dim f As String = cap.RutaDatos & "CERTS\" & Registro.CIF & "_" & Registro.CERT_ID & ".bin"
            If FicheroObligatorio Then
                If Not File.Exists(f) Then
                    ' Raised with the code CERTIFICADO_NO_ENCONTRADO so callers can tell a missing
                    ' key file from other errors; the Catch below rewraps it as a plain Exception
                    ' with the same message.
                    Throw New PKICOAS.TSException("Certificado del colegiado con DNI " & Registro.CIF & " no encontrado. Para poder utilizarlo en este equipo, debe exportarlo de donde lo tenga activo y luego importarlo en este ordenador.", "CERTIFICADO_NO_ENCONTRADO", Nothing)
                End If
                DC.ContenedorClavesBin = System.IO.File.ReadAllBytes(f)
            End If
            DC.DocIdentidad = Registro.CIF
            DC.NumPersonal = Registro.CodigoPersonal
            DC.TipoContenido = Registro.TipoContenido
            DC.Titulo = Registro.Titulo
            ' Value throws if either date is null in the row, and that is rewrapped by the Catch.
            DC.ValidoDesde = Registro.FechaValidez.Value
            DC.ValidoHasta = Registro.FechaCaducidad.Value
            Return DC
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Overload for public certificates: the container comes from the row itself, so no file is
    ''' read.
    ''' </summary>
    Friend Shared Function ObtieneDC(Registro As CertificadosPublicos) As DatosCertificado
        Try
            Dim DC As New DatosCertificado()
            DC.CertIDhex = Registro.CERT_ID
            DC.ContenedorClavesBin = Registro.ContenedorClaves
            DC.DocIdentidad = Registro.CIF
            DC.NumPersonal = Registro.CodigoPersonal
            DC.TipoContenido = Registro.TipoContenido
            DC.Titulo = Registro.Titulo
            DC.ValidoDesde = Registro.FechaValidez.Value
            DC.ValidoHasta = Registro.FechaCaducidad.Value
            Return DC
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps a stored CRL row onto DatosCRL. Each nullable column read with Value (creation date,
    ''' number, next update) must be filled, or the call throws a rewrapped exception.
    ''' </summary>
    Public Shared Function ObtieneDatosCRL(Registro As CRL) As PKI_SOLDEREL.DatosCRL
        Try
            Dim DC As New DatosCRL()
            DC.CertIDemisorHex = Registro.CERT_ID
            DC.ContenedorCRLbin = Registro.Contenedor_CRL
            DC.FechaCreacion = Registro.Fecha_Creacion.Value
            DC.NumeroCRL = Registro.Numero_CRL.Value
            DC.ProximaActualizacion = Registro.Fecha_Proxima_Actualizacion.Value
            DC.TipoContenidoEmisor = Registro.Tipo_Contenido
            DC.TituloEmisor = Registro.Titulo
            Return DC
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function


End Class
