' Handles certificate lookup, signing and encryption of colegiado files for SOLDEREL, and
' assignment of NRL and NTL through the external WCF service. Certificates come from the SOLDEREL
' database. The related child certificates of a NIF are ranked newest first and checked against
' validation data built at SQL Server time. FirmayEncriptafichero runs the send chain in order: it
' loads the colegiado file, builds its attributes, signs or copies the base file, encrypts it for
' the server certificate, and stores a SHA-256 hash before saving. Each public or Friend entry
' point opens its own connection through NuevaConexion, except CompruebaNTLyNRL, which works on
' the context passed to it.
Imports bdCOASVD.Utilidades
Imports tsl5.Extensiones

Partial Public Class EnlacePKI

  ''' <summary>
  ''' Runs the strict search on its own connection. When ExigirValidez is False, any failure of that
  ''' search falls back to the newest certificate without validation, but ObtieneUltimoDC can still
  ''' throw when the NIF has no certificate at all. That exception is not caught here.
  ''' </summary>
  Friend Shared Function ObtieneDCValido(NIF As String,
                       Politicas As PKICOAS.PKI_SOLDEREL.PoliticasCertEnum,
                       Optional ExigirValidez As Boolean = True
                      ) As PKICOAS.PKI_SOLDEREL.DatosCertificado
    Dim res As PKICOAS.PKI_SOLDEREL.DatosCertificado = Nothing
    Dim ctxSOLDEREL = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
    Try
      res = ObtieneDCValido(ctxSOLDEREL, NIF, Politicas)
    Catch ex As Exception
      If ExigirValidez Then
        ' The message is kept and the original exception, including a TSException with its code,
        ' stays reachable through InnerException.
        Throw New Exception(ex.Message, ex)
      Else
        'Devolvemos el último certificado
        res = ObtieneUltimoDC(ctxSOLDEREL, NIF, Politicas)
        'Esto podemos hacerlo porque los certificados son redistribuidos
        'a la hora de crearse los FUS'C
        res.ValidoDesde = Now.Date.AddDays(-1)
        ' The forced window runs from yesterday to 100 days after today on the local clock, not on
        ' the SQL Server time used by the strict check. If today is day 0, the window spans day -1
        ' to day 100.
        res.ValidoHasta = Now.Date.AddDays(100)
      End If
    End Try

    Return res
  End Function
  ''' <summary>
  ''' Returns the newest related child certificate that passes EsValido, or throws TSException with
  ''' code CERTIFICADO_NO_VALIDO. ToList materialises the query once so it can be counted and then
  ''' iterated.
  ''' </summary>
  Private Shared Function ObtieneDCValido(ctxSOLDEREL As bdCOASVD.COASVDEntities, NIF As String,
                       Politicas As PKICOAS.PKI_SOLDEREL.PoliticasCertEnum
                      ) As PKICOAS.PKI_SOLDEREL.DatosCertificado
    Dim res As PKICOAS.PKI_SOLDEREL.DatosCertificado = Nothing

    Dim dc As PKICOAS.PKI_SOLDEREL.DatosCertificado = Nothing

    ' Validation data is built from the requested policies and the database server's current time,
    ' so local clock skew does not affect the check.
    Dim DV As PKICOAS.PKI_SOLDEREL.DatosValidacion = EnlacePKI.dv(ctxSOLDEREL, Politicas, AhoraSqlServer(ctxSOLDEREL), True)

    'Muy ineficente, pero debe ser muy bajo el número de certificados íntimamente relacionados
    Dim QuerCertsHijosUltimoAsc = ctxSOLDEREL.certificadosrelacionados.
      Where(Function(c) c.colegiadosrelacionados.NIFColegiadoHijo = NIF).
      OrderByDescending(Function(c) c.FechaValidez).ToList
    If QuerCertsHijosUltimoAsc.Count = 0 Then
      Throw New PKICOAS.TSException($"No existen certificados válidos para el colegiado con cif {NIF}", "CERTIFICADO_NO_VALIDO")
    End If

    Dim MotivoNoValido As String = ""
    Dim MotivoPrimeraIteracion As String = ""
    Dim EsValido As Boolean = False
    ' Certificates are tried in descending FechaValidez order and the loop stops at the first
    ' valid one. Only the first failure reason is kept, which is the reason for the newest
    ' certificate. Example: with three certificates where the newest fails and the second passes,
    ' the second is returned; if all three fail, the message carries the newest one's reason.
    For Each certHijo In QuerCertsHijosUltimoAsc
      dc = ObtieneDC(certHijo, True)

      If dc.EsValido(DV, MotivoNoValido) Then
        EsValido = True

        Exit For
      Else
        If MotivoPrimeraIteracion = "" Then
          MotivoPrimeraIteracion = MotivoNoValido
        End If
      End If

    Next

    ' dc holds the last certificate examined, and it is used only when the loop exited on a valid
    ' one.
    If EsValido Then
      res = dc
    Else
      Throw New PKICOAS.TSException($"Certificado no Válido. Causa: {MotivoPrimeraIteracion}",
        "CERTIFICADO_NO_VALIDO")
    End If

    Return res
  End Function

  ''' <summary>
  ''' Picks the certificate with the latest FechaValidez for the NIF without checking validity, and
  ''' reads it with ObtieneDC(..., False) rather than True.
  ''' </summary>
  Private Shared Function ObtieneUltimoDC(ctxSOLDEREL As bdCOASVD.COASVDEntities, NIF As String,
                       Politicas As PKICOAS.PKI_SOLDEREL.PoliticasCertEnum
                      ) As PKICOAS.PKI_SOLDEREL.DatosCertificado

    Dim res As PKICOAS.PKI_SOLDEREL.DatosCertificado = Nothing
    Dim DV As PKICOAS.PKI_SOLDEREL.DatosValidacion = EnlacePKI.dv(ctxSOLDEREL, Politicas, AhoraSqlServer(ctxSOLDEREL), True)

    'Muy ineficente, pero debe ser muy bajo el número de certificados íntimamente relacionados
    Dim QuerCertsHijosUltimoAsc = ctxSOLDEREL.certificadosrelacionados.
      Where(Function(c) c.colegiadosrelacionados.NIFColegiadoHijo = NIF).
      OrderByDescending(Function(c) c.FechaValidez)

    Dim certHijo = QuerCertsHijosUltimoAsc.FirstOrDefault
    ' An empty set gives the same exception and code as the strict path, so callers cannot tell
    ' the two cases apart by code.
    If certHijo Is Nothing Then
      Throw New PKICOAS.TSException($"No existen certificados válidos para el colegiado con cif {NIF}", "CERTIFICADO_NO_VALIDO")
    End If

    res = ObtieneDC(certHijo, False)

    Return res
  End Function


  ''' <summary>
  ''' Writes the encrypted file to disk. The only recipient is the public certificate with Codigo
  ''' "REGENTDIG" and the latest FechaCreacion. First throws when no such row exists. Validation
  ''' uses the NORMAL policy at SQL Server time.
  ''' </summary>
  Public Shared Sub EncriptaFichParaSolderel(FicheroFirmado As String, FicheroEncriptado As String, TipoFichBase As String,
        OtrosAtributos As String(), Optional prog As PKICOAS.Progreso = Nothing)
    Try
      Dim ctxSOLDEREL = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
      'Encriptamos con el certificado del servidor
      Dim QueDC = ObtieneDC(ctxSOLDEREL.CertificadosPublicos _
          .Where(Function(c) c.Codigo = "REGENTDIG").OrderByDescending(Function(c) c.FechaCreacion).First)

      'Obtenemos el DatosCertificado
      Dim DCDest = New PKICOAS.PKI_SOLDEREL.DatosDestinatario() {New PKICOAS.PKI_SOLDEREL.DatosDestinatario(QueDC, False)}

      PKICOAS.PKI_SOLDEREL.CrearFichEncriptado(FicheroFirmado, TipoFichBase, DCDest, OtrosAtributos,
        EnlacePKI.dv(PKICOAS.PKI_SOLDEREL.PoliticasCertEnum.NORMAL, bdCOASVD.Utilidades.AhoraSqlServer(ctxSOLDEREL), False),
        FicheroEncriptado, prog, Nothing, True, True
      )
    Catch ex As Exception
      Throw ex
    End Try
  End Sub

  ''' <summary>
  ''' Returns the encrypted content as bytes instead of writing a file. It differs from the file
  ''' overload by using the "REGENTDIG-G2" certificate, so the two overloads encrypt for different
  ''' server certificates.
  ''' </summary>
  Public Shared Function EncriptaFichParaSolderel(FicheroFirmado As String, TipoFichBase As String, OtrosAtributos As String(),
        Optional prog As PKICOAS.Progreso = Nothing) As Byte()

    Dim res As Byte() = Nothing
    Try
      Dim ctxSOLDEREL = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
      'Encriptamos con el certificado del servidor
      Dim QueDC = ObtieneDC(ctxSOLDEREL.CertificadosPublicos _
          .Where(Function(c) c.Codigo = "REGENTDIG-G2").OrderByDescending(Function(c) c.FechaCreacion).First)

      'Obtenemos el DatosCertificado
      Dim DCDest = New PKICOAS.PKI_SOLDEREL.DatosDestinatario() {New PKICOAS.PKI_SOLDEREL.DatosDestinatario(QueDC, False)}

      ' The whole signed file is read into memory before encryption.
      Dim datosFic As Byte() = PKICOAS.UtilsBArray.Fichero2Array(FicheroFirmado, "", Long.MaxValue, 0L)
      res = PKICOAS.PKI_SOLDEREL.CrearFichEncriptado(datosFic, TipoFichBase, DCDest, OtrosAtributos,
        EnlacePKI.dv(PKICOAS.PKI_SOLDEREL.PoliticasCertEnum.NORMAL, bdCOASVD.Utilidades.AhoraSqlServer(ctxSOLDEREL), False),
        True
      )

    Catch ex As Exception
      Throw ex

    End Try

    Return res
  End Function

  ''' <summary>
  ''' Builds the KEY=value attributes embedded in signed and encrypted files. Municipios and
  ''' Enumeraciones3 may be Nothing and yield empty values. Documentos, Trabajos, TiposDocumentos,
  ''' GruposTrabajo and Propiedades are dereferenced directly and must be present.
  ''' </summary>
  Friend Shared Function RellenaAtributosOriginalColegiado(fich As bdCOASVD.FicherosColegiados) As String()
    ' New String(12) creates 13 slots, indexes 0 to 12; adding an attribute needs a larger bound.
    Dim res As String() = New String(12) {}
    res(0) = $"ORIGINAL_COLEGIADO.DESCRIPCION_PROYECTO={fich.Documentos.Trabajos.DescripcionTrabajo}"
    res(1) = $"ORIGINAL_COLEGIADO.TIPO_DOCUMENTO={fich.Documentos.TiposDocumentos.Descripcion}"
    res(2) = $"ORIGINAL_COLEGIADO.TIPO_OFICIAL={fich.Documentos.TiposDocumentos.idTipoDocumento.ToString}"
    res(3) = $"ORIGINAL_COLEGIADO.CLASE_TRABAJO={fich.Documentos.Trabajos.ClaseTrabajo}"
    res(4) = $"ORIGINAL_COLEGIADO.CODIGO_POSTAL={fich.Documentos.Trabajos.CodigoPostal.NothingAVacio}"
    res(5) = $"ORIGINAL_COLEGIADO.PROVINCIA={If(fich.Documentos.Trabajos.Municipios Is Nothing, "", fich.Documentos.Trabajos.Municipios.Provincias.Nombre)}"
    res(6) = $"ORIGINAL_COLEGIADO.POBLACION={If(fich.Documentos.Trabajos.Municipios Is Nothing, "", fich.Documentos.Trabajos.Municipios.Nombre)}"
    res(7) = $"ORIGINAL_COLEGIADO.TIPO_DOMICILIO={If(fich.Documentos.Trabajos.Enumeraciones3 Is Nothing, "", fich.Documentos.Trabajos.Enumeraciones3.Descripcion)}"
    res(8) = $"ORIGINAL_COLEGIADO.DOMICILIO={fich.Documentos.Trabajos.Domicilio.NothingAVacio}"
    res(9) = $"ORIGINAL_COLEGIADO.GRUPO_TRABAJO={fich.Documentos.Trabajos.GruposTrabajo.Descripcion}"

    res(10) = $"ORIGINAL_COLEGIADO.NUMERO_PROMOTORES={fich.Documentos.Propiedades.Count.ToString}"

    ' The running assembly's name and version are recorded, so output from different program
    ' builds can be distinguished.
    res(11) = $"VERSIONES.NOMBRE_EXE={System.Reflection.Assembly.GetExecutingAssembly.GetName.Name}"
    res(12) = $"VERSIONES.EXE={System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString}"
    Return res
  End Function

  ''' <summary>
  ''' Program files embedded in a signed file (the zip library), as GeneraAcuseVisadoRecibido embeds them.
  ''' </summary>
  Friend Shared Function FichsEntorno() As String()
    Return {System.AppDomain.CurrentDomain.BaseDirectory & "\ZipForge2003.dll"}
  End Function

  ''' <summary>
  ''' Returns True at once when FicheroFirmado already exists, skipping signing, encryption, hashing
  ''' and saving. Otherwise it runs the whole chain and returns False. Any failure is rethrown with
  ''' the original as inner exception.
  ''' </summary>
  Public Shared Function FirmayEncriptafichero(fe As FicheroEnvio,
                                               FicheroBase As String, FicheroFirmado As String, FicheroEncriptado As String) As Boolean
    Dim res As Boolean
    Try
      If IO.File.Exists(FicheroFirmado) Then
        Return True
      End If

      Dim ctxSOLDEREL = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
      ' First throws when no FicherosColegiados row matches fe.idFichero.
      Dim fichColegiado = ctxSOLDEREL.FicherosColegiados.Where(Function(f) f.idFicheroColegiado = fe.idFichero).Select(Function(f) f).First
      'Obtenemos los atributos
      Dim OtrosAtributos As String() = RellenaAtributosOriginalColegiado(fichColegiado)

      Dim TipoFichBase As String
      ' Only AD.GUMA documents use the adhesion type; every other code uses TRABAJO_A_VISAR_3. The
      ' encryption step prefixes either one with "FICH_FIRMADO.".
      If fe.CodigoTipoDocumento = "AD.GUMA" Then
        TipoFichBase = "SOLICITUD_ADHESION_GMU_1"
      Else
        TipoFichBase = "TRABAJO_A_VISAR_3"
      End If

      ' Signing validation uses the RC_AC_AP policies, unlike the NORMAL policy used for
      ' encryption.
      Dim DV As PKICOAS.PKI_SOLDEREL.DatosValidacion = EnlacePKI.dv(PKICOAS.PKI_SOLDEREL.PoliticasCertEnum.RC_AC_AP, bdCOASVD.Utilidades.AhoraSqlServer(ctxSOLDEREL), True)

      fe.Estado = bdCOASVD.Estados.EstadoEnvio.Firmado
      Dim prog As New pkiprogreso(fe)
      ' With a SOLDEREL user set, the base file is copied unchanged in place of a signed file.
      If Comun.UsuarioSOLDEREL <> "" Then
        'En el futuro podremos firmar con usuario y directamente que envíe el fichero SOLDEREL
        'El servidor ya sabrá con que tipo lo tiene que guardar
        IO.File.Copy(FicheroBase, FicheroFirmado)
      Else
        'Generamos el fichero firmado
        PKICOAS.PKI_SOLDEREL.CrearFichFirmado(FicheroBase, TipoFichBase, fichColegiado.BloqueFirma, FichsEntorno(), OtrosAtributos, DV, FicheroFirmado, prog, Nothing, False)
      End If

      'Generamos el fichero encriptado y lo firmamos con los mismos atributos extra 
      'que se han guardado en el original que ha firmado el colegiado
      If IO.File.Exists(FicheroEncriptado) Then IO.File.Delete(FicheroEncriptado)
      ' The earlier delete means any leftover encrypted file from a failed run is rebuilt rather
      ' than reused.
      fe.Estado = bdCOASVD.Estados.EstadoEnvio.Encriptado

      ' The file overload is called, so encryption targets the REGENTDIG certificate, with a fresh
      ' progress object bound to fe.
      EncriptaFichParaSolderel(FicheroFirmado, FicheroEncriptado, "FICH_FIRMADO." & TipoFichBase, OtrosAtributos, New pkiprogreso(fe))

      'Guardamos el hash
      fe.Hash = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(FicheroEncriptado)

      ' Saving happens only after the hash is computed, so an exception in signing or encryption
      ' saves nothing through this context.
      ctxSOLDEREL.SaveChanges()
      res = False
    Catch ex As Exception
      Throw New Exception(ex.Message, ex)
    End Try

    Return res
  End Function


  ''' <summary>
  ''' Calls the service only when the document has no NRL or its prepayment reference differs from
  ''' the one last assigned.
  ''' </summary>
  Friend Shared Sub CompruebaNTLyNRL(bd As bdCOASVD.COASVDEntities, Documento As bdCOASVD.Documentos, NIFFirmante As String)
    Try
      Dim mens As String = ""
      If Documento.NRL.NothingAVacio = "" OrElse Documento.ReferenciaPagoAnticipado <> Documento.ReferenciaPagoAnticipadoAsignada Then
        'Nos conectamos al servidor
        Dim WCFSolderel As ServicioWCFSolderelExterno.WCFSolderelExternoClient = Comun.ObtieneWCFSolderelExterno()
        Dim claveAutenticacion = ObtieneAutenticador(WCFSolderel, 1)

        'Si estamos ejecutando el cliente de tramitación, le asignamos un NTL, 
        'ya que nosotros se lo asignamos
        If Comun.UsuarioSOLDEREL.NothingAVacio = "" AndAlso
         Documento.Trabajos.NTL.NothingAVacio = "0000" Then
          'Tenemos que calcular el nuevo NLT 
          Dim MiColegiado = bd.Colegiados.Where(Function(x) x.NIF = Comun.NIFColegiado).First
          If Not MiColegiado.ContadorTrabajos.HasValue Then
            ' Starting at 100000 makes the first generated counter 100001, so generated NTLs
            ' always use at least six digits.
            MiColegiado.ContadorTrabajos = 100000  'Para que no pueda tener códigos menores
          End If

          'Primero contemplamos el caso de que se creen muchos registros
          Dim NTLColegiado As String
          ' Increments until no Trabajos row has the candidate NTL. Example: NumeroInstalacion 7
          ' with counter 100000 gives "7-100001", and "7-100002" if that one is taken. PadLeft(6)
          ' has no effect once the counter reaches six digits.
          Do
            MiColegiado.ContadorTrabajos += 1
            NTLColegiado = $"{MiColegiado.NumeroInstalacion}-{MiColegiado.ContadorTrabajos.ToString.PadLeft(6, "0"c)}"
          Loop While bd.Trabajos.Any(Function(x) x.NTL = NTLColegiado)

          'Lo guardará en el documento de código
          Documento.Trabajos.NTL = NTLColegiado
          ' Saved before the service call, so the advanced counter and new NTL persist even if the
          ' NRL request then fails.
          bd.SaveChanges()
        End If
        Dim nrl As String = WCFSolderel.ObtieneNRL(claveAutenticacion, Comun.idColegiado, Comun.NumeroInstalacion,
          Documento.idDocumento, Documento.ReferenciaPagoAnticipado.NothingAVacio, Documento.ImportePagoAnticipado, mens)
        ' A non-empty mens from the service aborts before any document field changes.
        If mens <> "" Then
          Throw New Exception(mens)
        End If
        If nrl.Length <> 15 Then
          Throw New Exception("Error la longitud del NRL no es correcta")
        End If

        ' Recording the assigned reference stops later calls from contacting the service again
        ' unless the reference changes or the NRL is empty.
        Documento.ReferenciaPagoAnticipadoAsignada = Documento.ReferenciaPagoAnticipado
        If Documento.NRL.NothingAVacio = "" Then
          ' The NTL becomes the text before the first dot of the NRL, replacing any generated one.
          ' When only the reference changed, the existing NRL and NTL are kept.
          Documento.Trabajos.NTL = nrl.Split(New Char() {"."c})(0)
          Documento.NRL = nrl
          '#4400: BORRAMOS CUALQUIER FICHERO QUE HALLAMOS CREADO A NRL PENDIENTE
          'Normalmente no estará completo, pero cuando falle tenemos que borrarlo...
          Dim UltimoNumFich As Integer = 1
          If Documento.FicherosColegiados.Any Then
            ' Uses the highest NumeroFichero, or 1 when the document has no files. Example: with
            ' files 1 and 2 and NRL N, it deletes N_002.pdf and N_002_DA.pdf under
            ' DOCUMENTOS_COLEGIADOS.
            UltimoNumFich = Documento.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last.NumeroFichero
          End If
          Dim IdDocumento As String = Documento.idDocumento.ToString
          Dim NRLF As String = Documento.NRL & "_" & UltimoNumFich.ToString.PadLeft(3, "0"c)
          Dim fperdoc As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & NRLF & ".pdf"
          Dim fperdocDA As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & NRLF & "_DA.pdf"
          If IO.File.Exists(fperdoc) Then IO.File.Delete(fperdoc)
          If IO.File.Exists(fperdocDA) Then IO.File.Delete(fperdocDA)

        End If

      End If

    Catch ex As Exception
      ' Rewrapped with the same message, leaving the original as InnerException.
      Throw New Exception(ex.Message, ex)
    End Try


  End Sub


End Class
