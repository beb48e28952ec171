' Signs the most recent colegiado file of a document for one signer, then saves the result. The
' shared method finds three files under the data folder, all named from the NRL and file number:
' the PDF, the attachments PDF and an XML snapshot. It checks their stored SHA-1 hashes and signs
' the PDF in place through a .tmp file; for final-certificate documents it also signs the
' attachments PDF. It then zips the three files, builds a signature block over the zip, sets the
' states and saves through ApCabLin. The Finally block resets the PKI_SOLDEREL password cache and
' interactive mode. Caught errors end in a message box, except cancellations, which stay silent.
Option Strict On

Imports System.Security.Cryptography.X509Certificates
Imports bdCOASVD
Imports PKICOAS
Imports PKICOAS.PKI_SOLDEREL
Imports PKICOAS.TSException
Imports tsl5
Imports tsl5.crypt
Imports tsl5.Utilidades
Imports tsUtilsPDF.pdf
Imports tsWPF
Imports TSpdfUtils
Imports DevExpress.Xpf.Core
Imports System.IO
Imports System.Windows
Imports TSpdf.Pdfa.Exceptions

Partial Public Class EnlacePKI


    ''' <summary>
    ''' Documento needs at least one FicherosColegiados, and NIFFirmante must match a signer of the
    ''' highest-numbered one. Otherwise Last or First throw inside the Try, and the error is logged
    ''' and shown. An empty DocumentosAdjuntos means no attachment was supplied.
    ''' </summary>
    Friend Shared Sub FirmarClick(ByVal bd As COASVDEntities, ByVal apcl As ApCabLin, ByVal Documento As Documentos, ByVal NIFFirmante As String, ByVal DocumentosAdjuntos As String)

        Dim rutaPDF As String
        Dim rutaXML As String
        Dim rutaDA As String

        ' Declared outside the Try so both Catch blocks can close it. It stays Nothing when no
        ' certificate was obtained, and the empty Catch around Close absorbs that case.
        Dim PDFFirmado As System.IO.FileStream = Nothing

        Try
            'Obtiene el fichero a visar
            Dim FicherosColegiados As FicherosColegiados = Documento.FicherosColegiados.OrderBy(Function(X) X.NumeroFichero).Last

            ' Picks the signer row of the highest-numbered file whose colegiado has the given NIF.
            Dim Firmante = (From x In FicherosColegiados.Firmantes Where x.Colegiados.NIF = NIFFirmante).First

            ' Efectúa las comprobaciones adecuadas y crea los ficheros de firma
            Dim NombreCAE As String = Documento.NRL & "_" & Firmante.FicherosColegiados.NumeroFichero.ToString.PadLeft(3, "0"c)


            ' Names are concatenated with no separator, so RutaDatos must end in one. Example: NRL
            ' "A1" and NumeroFichero 7 give NombreCAE "A1_007" and the file
            ' DOCUMENTOS_COLEGIADOS\A1_007.pdf.
            rutaPDF = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & NombreCAE & ".pdf"

            If Not System.IO.File.Exists(rutaPDF) Then
                ' On the first pass the PDF still carries the idDocumento name and is renamed to
                ' NombreCAE. Later passes find the renamed file and skip this.
                Dim DAautomaticos As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & Documento.idDocumento.ToString & ".pdf"

                If Not File.Exists(DAautomaticos) Then Throw New TSException("No existe el fichero " & DAautomaticos, "ERROR_COMUN.FICHERO_A_FIRMAR_INEXISTENTE", Nothing)

                Try
                    ' modificado 18/07/2021
                    System.IO.File.Move(DAautomaticos, rutaPDF)
                Catch ex As Exception
                    ' Any failure of the move is reported as the file being open, whatever its
                    ' real cause.
                    Throw New TSException("El documento a firmar está abierto. Ciérrelo antes de firmarlo", "ERROR_COMUN.FICHERO_ABIERTO", Nothing)
                End Try

            End If

            rutaDA = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & NombreCAE & "_DA.pdf"

            ' The supplied attachment becomes rutaDA only when nobody has signed yet or there is a
            ' single signer. Later signers of a multi-signer file must reuse the rutaDA already on
            ' disk.
            If FicherosColegiados.Firmantes.Where(Function(x) x.HaFirmado).Count = 0 OrElse FicherosColegiados.Firmantes.Count = 1 Then
                ' Es la primera firma de este documento -> creamos el fichero de documentación adicional con el PDF que nos han pasado
                If DocumentosAdjuntos <> "" And DocumentosAdjuntos <> rutaDA Then
                    If DocumentosAdjuntos <> "" AndAlso Not File.Exists(DocumentosAdjuntos) Then Throw New TSException("El documento adjunto no existe. Adjúntelo de nuevo.", "ERROR_COMUN.NO_EXISTE_DOCUMENTO_ADJUNTO", Nothing)
                    ' The inequality check above keeps a file from being copied onto itself.
                    ' Overwrite is allowed, so re-signing a single-signer file replaces the
                    ' earlier attachments.
                    File.Copy(DocumentosAdjuntos, rutaDA, True)

                End If
            Else
                If DocumentosAdjuntos <> "" AndAlso Not File.Exists(rutaDA) Then
                    Throw New TSException("El documento adjunto no existe. Elimine las firmas y adjúntelo de nuevo.", "ERROR_COMUN.NO_EXISTE_DOCUMENTO_ADJUNTO", Nothing)
                End If

            End If
            rutaXML = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & NombreCAE & ".xml"
            ' The XML snapshot is written once. Later signers reuse it, so changes made to
            ' Documento after the first write are not reflected in it.
            If Not File.Exists(rutaXML) Then
                Dim DocumentoSerializable As New DocumentoSerializable(Documento)
                ' Guardamos la serialización XML del Documento
                Serializar(DocumentoSerializable, rutaXML, False)

            End If

            ' Son actividades que sólo se dan en la primera firma del documento
            If Firmante.FicherosColegiados.HashFichBase1 <> "" AndAlso Firmante.FicherosColegiados.HashFichBase1 <> CalcularHashSHA1(rutaPDF) AndAlso UsuarioSOLDEREL = "" Then
                ' A changed PDF is only rejected once someone has signed. With no signatures the
                ' new content is accepted and its hash is stored again after signing.
                If Firmante.FicherosColegiados.Firmantes.Where(Function(x) x.HaFirmado).Count > 0 Then Throw New Exception("El fichero firmado original ha sido cambiado. Elimine las firmas y fírmelo de nuevo.")
            End If

            If DocumentosAdjuntos <> "" Then
                If File.Exists(rutaDA) Then
                    ' The attachments hash is taken when nothing is stored yet or nobody has
                    ' signed. From then on it is compared, and a change blocks further signatures
                    ' unless UsuarioSOLDEREL is set.
                    If (Firmante.FicherosColegiados.HashFichBase2 = "" Or Firmante.FicherosColegiados.Firmantes.Where(Function(x) x.HaFirmado).Count = 0) Then
                        Firmante.FicherosColegiados.HashFichBase2 = CalcularHashSHA1(rutaDA)
                    ElseIf Firmante.FicherosColegiados.HashFichBase2 <> CalcularHashSHA1(rutaDA) AndAlso
                    UsuarioSOLDEREL = "" Then
                        Throw New Exception("El fichero de documentos adjuntos ha sido cambiado. Elimine las firmas y fírmelo de nuevo.")
                    End If

                End If
            End If

            Dim RazonFirma As String = "DOCUMENTO A VISAR. R.L.: " & Documento.NRL & "_" & Firmante.FicherosColegiados.NumeroFichero.ToString.PadLeft(3, "0"c)
            Dim Comentario As String = "DOCUMENTO A VISAR. R.L.: " & Documento.NRL & "_" & Firmante.FicherosColegiados.NumeroFichero.ToString.PadLeft(3, "0"c) & " " & Documento.TiposDocumentos.Descripcion & " " & Documento.Trabajos.ClaseTrabajo

            Dim DC As DatosCertificado = Nothing
            ' A certificate failure aborts for ordinary users. When UsuarioSOLDEREL is set, the
            ' document is marked Intercolegial and DC stays Nothing. The PDFs are then left
            ' unsigned and BloqueFirma becomes the UTF-8 bytes of the zip's SHA-1 hash.
            Try
                ' Reset before the lookup so a True left from an earlier attempt does not survive
                ' when a certificate is now found.
                Documento.Intercolegial = False
                ' Passes True for the current signer, the same flag the signer loop below gives
                ' only to the current signer.
                DC = ObtieneDCValido(Firmante.Colegiados.NIF, PoliticasCertEnum.FirmaEnTrabajosColegiados, True)

            Catch ex As Exception
                If UsuarioSOLDEREL = "" Then
                    Throw New Exception(ex.Message, ex)
                Else
                    Documento.Intercolegial = True
                End If
            End Try

            If DC IsNot Nothing Then

                ' The signed output goes to a sibling .tmp file, because the signer reads rutaPDF
                ' while writing.
                PDFFirmado = New FileStream(rutaPDF & ".tmp", FileMode.Create)

                Dim carpetaTemp As String = ObtieneDirectorioAleatorio()

                ' Passwords stay cached for 420 minutes, and interactive mode lets the first
                ' certificate access prompt. The Finally block puts both back and empties the
                ' cache.
                MaxMinutosInactividadContraseñasEnCache = 420
                ModoInteractivo = True

                Dim infi As New IO.FileInfo(rutaPDF)
                ' 2147483648 is 2^31 bytes. Smaller PDFs are signed by TSpdfUtils from the
                ' certificate exported as PFX bytes. Larger ones are signed by tsUtilsPDF from an
                ' X509Certificate2, using the random temp folder.
                If infi.Length < 2147483648L Then 'menor que 2 gb
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()

                    ' The random password of 20 to 40 characters only protects the PFX bytes
                    ' during this call. The same pair is reused to sign the attachments.
                    Dim password As String = RandomString(20, 40)

                    Dim bytes As Byte() = SolderelCrypt.Crypt.DatosCertAPFXBin(DC, "PROCESO DE FIRMA DE:" & vbCrLf &
                                                             "  Identificador Documento  : " & Documento.NRL & vbCrLf &
                                                             "  Descripción del Documento: " & Documento.TiposDocumentos.Descripcion & " " & Documento.Trabajos.DescripcionTrabajo & vbCrLf & vbCrLf &
                                                             "FIRMA: ",
                                                             vbCrLf & "         (El proceso implicitamente incluye la firma de PDFs)", password)


                    TSpdfUtils.Firmas.FirmaPDF(New IO.MemoryStream(bytes), password, "", rutaPDF, PDFFirmado, "SOLICITUD VISADO/REGISTRO DOCUMENTO R.L.: " & Documento.NRL, "informatica@colegio.example", "SEVILLA", False, True, "", False, False)

                    ' The stream must be closed before the swap. The original is deleted first
                    ' because File.Move fails when the destination already exists.
                    PDFFirmado.Close()
                    File.Delete(rutaPDF)
                    File.Move(rutaPDF & ".tmp", rutaPDF)

                    ' Si es un certificado final hay que firmar el PDF de Documentación Adicional
                    If Documento.TiposDocumentos.Codigo.EndsWith("CERTIFICADO FINAL DE OBRAS") Then
                        ' Only final-certificate document types get a signed attachments PDF. Its
                        ' hash is taken again afterwards, because signing changes its bytes and
                        ' the next signer's comparison would otherwise fail.
                        If File.Exists(rutaDA) Then
                            Dim PDFFirmadoDA As New FileStream(rutaDA & ".tmp", FileMode.Create)
                            MaxMinutosInactividadContraseñasEnCache = 420
                            ' Non-interactive, because the password was already entered for the
                            ' main PDF and is cached.
                            ModoInteractivo = False
                            TSpdfUtils.Firmas.FirmaPDF(New IO.MemoryStream(bytes), password, "", rutaDA, PDFFirmadoDA, "FIRMA DOCUMENTACIÓN ANEXA R.L.: " & Documento.NRL, "informatica@colegio.example", "SEVILLA", False, True, "", False, False)
                            PDFFirmadoDA.Close()
                            File.Delete(rutaDA)
                            File.Move(rutaDA & ".tmp", rutaDA)
                            Firmante.FicherosColegiados.HashFichBase2 = CalcularHashSHA1(rutaDA)
                        End If
                    End If
                Else ' PDF de 2 gb o superior
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                    ' Same certificate prompt text as the PFX path, exported here as an
                    ' X509Certificate2 for the large-file signer.
                    Dim Certificado As X509Certificate2 = DC.ExportarAX509Certificate2("PROCESO DE FIRMA DE:" & vbCrLf &
                             "  Identificador Documento  : " & Documento.NRL & vbCrLf &
                             "  Descripción del Documento: " & Documento.TiposDocumentos.Descripcion & " " & Documento.Trabajos.DescripcionTrabajo & vbCrLf & vbCrLf &
                             "FIRMA: ",
                             vbCrLf & "         (El proceso implicitamente incluye la firma de PDFs)", True, False)
                    ' Uses the temp folder created earlier, which only this large-file branch
                    ' passes on.
                    tsUtilsPDF.pdf.FirmaPDF(Certificado, "", rutaPDF, PDFFirmado, "SOLICITUD VISADO/REGISTRO DOCUMENTO R.L.: " & Documento.NRL, "informatica@colegio.example", "SEVILLA", carpetaTemp, False, False)

                    PDFFirmado.Close()
                    File.Delete(rutaPDF)
                    File.Move(rutaPDF & ".tmp", rutaPDF)

                    ' Si es un certificado final hay que firmar el PDF de Documentación Adicional
                    If Documento.TiposDocumentos.Codigo.EndsWith("CERTIFICADO FINAL DE OBRAS") Then
                        If File.Exists(rutaDA) Then
                            ' Same attachments step as the smaller-file branch, done here with the
                            ' X509Certificate2 signer.
                            Dim PDFFirmadoDA As New FileStream(rutaDA & ".tmp", FileMode.Create)
                            MaxMinutosInactividadContraseñasEnCache = 420
                            ModoInteractivo = False
                            tsUtilsPDF.pdf.FirmaPDF(Certificado, "", rutaDA, PDFFirmadoDA, "FIRMA DOCUMENTACIÓN ANEXA R.L.: " & Documento.NRL, "informatica@colegio.example", "SEVILLA", carpetaTemp, False, False)
                            PDFFirmadoDA.Close()
                            File.Delete(rutaDA)
                            File.Move(rutaDA & ".tmp", rutaDA)
                            Firmante.FicherosColegiados.HashFichBase2 = CalcularHashSHA1(rutaDA)

                        End If

                    End If

                End If

            End If

            ' Taken after signing on every run, so the next signer's comparison expects this
            ' signed version of the PDF.
            Firmante.FicherosColegiados.HashFichBase1 = CalcularHashSHA1(rutaPDF)

            ' True while a signer other than the current one still lacks a signature, as FaltaFirmar reports.
            Dim FaltanFirmantes As Boolean = Firmante.FicherosColegiados.Firmantes.Where(Function(x) x IsNot Firmante AndAlso x.FaltaFirmar()).Count > 0

            ' *** Firmando el paquete a firmar
            Dim rutaZip As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & NombreCAE & ".zip"

            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            ' Packs the PDF, attachments and XML into rutaZip. Errors are kept in ex rather than
            ' thrown, so they are rethrown here. A cancellation becomes PROCESO_CANCELADO, for
            ' which no message is shown.
            Dim cpaf As New CreacionPaqueteAFirmar(rutaPDF, rutaDA, rutaXML, rutaZip)
            cpaf.Iniciar()
            If cpaf.ex IsNot Nothing Then Throw cpaf.ex
            If cpaf.Cancelado Then Throw New TSException("Proceso Cancelado", "PROCESO_CANCELADO.CREANDO_PAQUETE_A_FIRMAR", Nothing)

            If DevExpress.Xpf.Core.DXSplashScreen.IsActive = False Then
                DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
            End If
            DevExpress.Xpf.Core.DXSplashScreen.SetState("Firmando ...")

            If DC IsNot Nothing Then
                ' Validation data for the signing policy, taken at the database server's current
                ' time.
                Dim DatosValidacionFirma As DatosValidacion = dv(PoliticasCertEnum.FirmaEnTrabajosColegiados, bdCOASVD.Utilidades.AhoraSqlServer(bd), True)

                ' One slot per signer of the file, filled in list order by idxFirmante.
                Dim Firmantes(Firmante.FicherosColegiados.Firmantes.Count - 1) As DatosFirmante
                Dim idxFirmante As Integer
                For Each Firmante_ As Firmantes In Firmante.FicherosColegiados.Firmantes.ToList
                    Dim DCFirmante As DatosCertificado = Nothing
                    Try
                        ' Only the current signer's lookup passes True as the third argument.
                        DCFirmante = ObtieneDCValido(Firmante_.Colegiados.NIF, PoliticasCertEnum.FirmaEnTrabajosColegiados, Firmante_.Colegiados.NIF = Firmante.Colegiados.NIF)

                    Catch ex As Exception
                        ' For other signers an invalid certificate is tolerated, and a placeholder
                        ' that carries just a title stands in for it. For the current signer it
                        ' aborts, as does any other lookup error.
                        If PKICOAS.TSException.Es(ex, "CERTIFICADO_NO_VALIDO") Then
                            If Firmante_.Colegiados.NIF = Firmante.Colegiados.NIF Then
                                Throw New Exception(ex.Message, ex)
                            Else
                                DCFirmante = New DatosCertificado
                                DCFirmante.Titulo = ObtieneTituloCertificadoColegiado(Firmante_.Colegiados)
                            End If
                        Else
                            Throw New Exception(ex.Message, ex)
                        End If
                    End Try

                    ' The last argument marks which entry is the current signer.
                    Firmantes(idxFirmante) = New DatosFirmante(DCFirmante, False, False, Firmante_.Colegiados.NIF = Firmante.Colegiados.NIF)
                    idxFirmante += 1
                Next

                ' No abrirá diálogo de contraseñas al acceder a ellas por primera vez
                ModoInteractivo = False
                ' The signature block covers the zip, not the individual PDFs, and lists every
                ' signer built above.
                Firmante.FicherosColegiados.BloqueFirma = PKICOAS.PKI_SOLDEREL.Firmar(rutaZip, Documento.NRL, Documento.TiposDocumentos.Descripcion & " " & Documento.Trabajos.DescripcionTrabajo, Firmantes, DatosValidacionFirma, Nothing, Nothing, "", Nothing)
            Else
                ' Without a certificate, only the zip's hash text is stored. Nothing verifiable is
                ' recorded.
                Firmante.FicherosColegiados.BloqueFirma = System.Text.Encoding.UTF8.GetBytes(CalcularHashSHA1(rutaZip))

            End If

            ' The states are chosen from FaltanFirmantes: 50/4 when it is False, 62/3 when it is
            ' True.
            If Not FaltanFirmantes Then
                Firmante.FicherosColegiados.idEstado = 50
                Documento.idEstado = Estados.EstadosDocumento.Firmado
            Else
                Firmante.FicherosColegiados.idEstado = 62
                Documento.idEstado = 3
            End If
            ' Set only after BloqueFirma exists, so an earlier failure leaves this signer still
            ' pending.
            Firmante.HaFirmado = True

            If DevExpress.Xpf.Core.DXSplashScreen.IsActive = False Then
                DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen, Nothing, SplashScreenClosingMode.Default)
            End If
            DevExpress.Xpf.Core.DXSplashScreen.SetState("Guardando Datos ...")

            ' Saves the hashes, states, BloqueFirma and Intercolegial together. The files on disk
            ' were already replaced before this point.
            apcl.Guardar(Nothing, Nothing, False, True)

            apcl.RefrescaUC(False, False)

        Catch ex As TSpdf.Pdfa.Exceptions.PdfAConformanceException
            ' Raised by the PDF signers when a PDF does not meet PDF/A, which the message shown
            ' attributes to fonts that are not embedded.
            Try
                PDFFirmado.Close()
            Catch
            End Try
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DXMessageBox.Show("Alguno de los pdf's utilizados no están soportados por la aplicación debido a que no tiene todas sus fuentes embebidas.", "Error", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
        Catch ex As Exception ' Mensajes ya Controlados
            Try
                PDFFirmado.Close()
            Catch
            End Try
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()

            ' Si se ha cancelado una contraseña de un certificado no mostramos el texto de la excepción
            If Not Es(ex, "PROCESO_CANCELADO.*") Then
                ' Messages with ERROR_COMUN or certificate codes are expected and shown without
                ' logging. Anything else is logged through ErrorNoControlado first.
                If Not Es(ex, "ERROR_COMUN.*") And Not Es(ex, "CERTIFICADO_NO_VALIDO") And Not Es(ex, "CERTIFICADO_NO_ENCONTRADO") Then
                    ErrorNoControlado("FirmarClick", ex)
                End If
                DXMessageBox.Show(ex.Message, "Error", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
            End If
        Finally
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()

            ' Runs on success and on failure alike, so no cached password or non-interactive mode
            ' outlives this signing run.
            PKI_SOLDEREL.ModoInteractivo = True
            PKI_SOLDEREL.MaxMinutosInactividadContraseñasEnCache = 0
            PKI_SOLDEREL.VaciarCacheContraseñas()

        End Try

    End Sub
    ''' <summary>
    ''' Builds the certificate title used for a signer whose certificate is invalid. Example:
    ''' RazonSocial R, NIF D and NumeroColegiado 12 give "R DI=D N=12".
    ''' </summary>
    Private Shared Function ObtieneTituloCertificadoColegiado(ByVal Colegiado As Colegiados) As String
        Return Colegiado.RazonSocial & " DI=" & Colegiado.NIF & " N=" & Colegiado.NumeroColegiado

    End Function

End Class
