' Builds filled-in PDF forms for a project document from database records, and holds process-wide
' shared state for the rest of the application. The Friend wrappers count the document's
' architects and owners and split the work into pages of at most three architects and two owners.
' They call a per-page routine for each page, merge the page files into the destination, delete
' the intermediates and stamp version and count properties into the result. The per-page encargo
' routine reloads the document by id through its own database context. It fills a Hashtable that
' maps form-field names to values, then writes the communication (CE) and visa-request (SV)
' templates to disk.
Imports DevExpress.Mvvm.Service
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports PKI
Imports PKI.ReadPDF
Imports PKICOAS
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Interop
Imports tsl5.Datos.EstructurasDeDatos
Imports tsl5.Extensiones
Imports tsl5.Extensiones.DateTimeExtensions
Imports tsl5.Extensiones.StringExtensions
Imports tsUtilsPDF
Imports tsWPF

Partial Public Class Comun
    Friend Shared dxwIni As dxwInicio

    '''FIN Si la aplicación está asociada a un selolector real, aquí pondremos su nombre'''
    Friend Shared Property ClaveInstalacion As String
    Friend Shared bdLocal As tsl5.Datos.BBDD

    Friend Shared Property idUsuario As Integer?

    '''Para guardar datos durante una sesión'''
    Friend Shared dcfg As New tsl5.Datos.DatosConfiguracionCliente
    Friend Shared dcn As New tsl5.Datos.DatosConexionCliente
    Friend Shared dsc As New tsl5.Datos.DatosSesionCliente
    Friend Shared cap As New ConfiguracionAP

    ''' <summary>
    ''' GetTempPath already ends with a directory separator, so plain concatenation gives a
    ''' subfolder of the user's temp directory. The trailing backslash lets callers append a file
    ''' name directly. Nothing here creates the folder.
    ''' </summary>
    Friend Shared RutaTemporal As String = Path.GetTempPath & "PelroNix\"

    Friend Shared Property UsuarioSOLDEREL As String

    Public Shared Sub AbrirApEnPestaña(ByVal uc As tsWPF.tsUserControl, OtrosParametros As String, Optional SoloUnNuevo As Boolean = True)

        ' Hands the work to the user control's AbreAplicacionEnPestaña, passing the shared
        ' VentanaInicio.grupodoc, the DiseñoAp layout callback and the ErrorNoControladoAp
        ' handler. SoloUnNuevo is passed through unchanged and defaults to True.
        uc.AbreAplicacionEnPestaña(VentanaInicio.grupodoc, Nothing, New tsUserControl.Diseño(AddressOf DiseñoAp), AddressOf ErrorNoControladoAp, OtrosParametros, SoloUnNuevo:=SoloUnNuevo)

    End Sub

    ''' <summary>
    ''' Está metido en Comun por el tema PDFs, bindigns etc
    ''' </summary>
    ''' <param name="PaginaActual"></param>
    ''' <param name="NumeroPaginasTotal"></param>
    ''' <param name="DocumentoDestinoCE">Documento de salida con la comunicación de encargo</param>
    ''' <param name="DocumentoDestinoSV">Documento de salida con la solicitud de visado</param>
    Private Shared Sub CreaComunicacionEncargo(PaginaActual As Integer, NumeroPaginasTotal As Integer,
                                               iddoc As Integer,
                                               DocumentoDestinoCE As String, DocumentoDestinoSV As String, Fecha_Firma As Date)

        Try

            Dim dctit As New Hashtable

            Dim i, c As Integer, Colegio As String


            Dim bd As bdCOASVD.COASVDEntities
            ' Opens its own context on the bdSOLDEREL connection instead of receiving one, so the
            ' document is reloaded by id and all navigation collections below are read from this
            ' context.
            bd = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL)

            ' First throws if no document has this id; the Catch at the end rewraps that
            ' exception.
            Dim Doc As bdCOASVD.Documentos = (From x In bd.Documentos Where x.idDocumento = iddoc).First
            Dim Arqs As List(Of bdCOASVD.ArqInter) = Doc.ArqInter.ToList
            Dim Propies As List(Of bdCOASVD.Propiedades) = Doc.Propiedades.ToList
            Dim Colabs As List(Of bdCOASVD.Colaboradores) = Doc.Colaboradores.ToList

            c = 0
            'hasta 3 colegiados
            For i = 1 + (PaginaActual - 1) * 3 To Math.Min(3 + (PaginaActual - 1) * 3, Arqs.Count)
                Dim b As bdCOASVD.ArqInter = Arqs(i - 1)
                c = c + 1
                ' Keys use the slot number c (1 to 3) on the page, not the global index, so every
                ' page reuses the same form fields. Each c occurs once per call, so these Adds
                ' cannot collide; Hashtable.Add throws on a duplicate key.
                dctit.Add("ArqCol" & Trim(Str(c)), b.Colegiados.Nombre & " " & b.Colegiados.Apellidos)
                dctit.Add("NumCol" & Trim(Str(c)), b.Colegiados.NumeroColegiado)
                Colegio = ""
                If b.Colegiados.ColegioResidencia Is Nothing = False Then
                    Colegio = b.Colegiados.ColegioResidencia.Descripcion
                End If
                dctit.Add("ArqCol" & Trim(Str(c)) & "COA", Colegio)
                ' Percentage text that contains a % sign is written as the literal SF. Any other
                ' non-empty text is copied as is, and empty or Nothing leaves the field unset.
                If b.PorcentajeIntervencion.NothingAVacio.Contains("%") Then
                    dctit.Add("A" & Trim(Str(c)) & "-Partic", "SF")
                Else
                    If b.PorcentajeIntervencion.NothingAVacio <> "" Then
                        dctit.Add("A" & Trim(Str(c)) & "-Partic", b.PorcentajeIntervencion)
                    End If
                End If
                ' The role code picks which check boxes apply. TI.CO is marked as collaborator.
                ' TI.PRYODIR and TI.DE get separate direction and execution boxes plus a project
                ' box. Every other code folds both direction percentages into TecDir and also
                ' counts FUNICA toward TecRed.
                Select Case b.Enumeraciones.Codigo
                    Case "TI.CO"
                        dctit.Add("A" & Trim(Str(c)) & "-Colabo", "Sí")
                    Case "TI.PRYODIR", "TI.DE"
                        If b.PorcentajeDIREOBRA > 0 Then
                            dctit.Add("A" & Trim(Str(c)) & "-DirObr", "Sí")
                        End If
                        If b.PorcentajeDIREEJEC > 0 Then
                            dctit.Add("A" & Trim(Str(c)) & "-DirEje", "Sí")
                        End If
                        If b.PorcentajePBASICO > 0 Or b.PorcentajePEJECUCION > 0 Or b.PorcentajePROYECTO > 0 Then
                            dctit.Add("A" & Trim(Str(c)) & "-Proyec", "Sí")
                        End If
                    Case Else
                        If b.PorcentajeDIREOBRA > 0 Or b.PorcentajeDIREEJEC > 0 Then
                            dctit.Add("A" & Trim(Str(c)) & "-TecDir", "Sí")
                        End If
                        If b.PorcentajePBASICO > 0 Or b.PorcentajePEJECUCION > 0 Or b.PorcentajePROYECTO > 0 Or b.PorcentajeFUNICA > 0 Then
                            dctit.Add("A" & Trim(Str(c)) & "-TecRed", "Sí")
                        End If
                End Select


                ' Society keys carry no slot number, so each Add is guarded with Contains. The
                ' first architect on the page with a society sets NumSoc, SocProy and ArqCol4COA;
                ' later ones can only add S1 role flags that are still missing.
                If b.Sociedades Is Nothing = False Then
                    If b.PorcentajeDIREOBRA > 0 AndAlso dctit.Contains("S1-DirObr") = False Then dctit.Add("S1-DirObr", "Sí")
                    If b.PorcentajeDIREEJEC > 0 AndAlso dctit.Contains("S1-DirEje") = False Then dctit.Add("S1-DirEje", "Sí")
                    If (b.PorcentajePBASICO > 0 Or b.PorcentajePEJECUCION > 0 Or b.PorcentajePROYECTO > 0) AndAlso dctit.Contains("S1-Proyec") = False Then dctit.Add("S1-Proyec", "Sí")
                    If dctit.Contains("NumSoc") = False Then
                        dctit.Add("NumSoc", b.Sociedades.NumeroRegistro.ToString)
                    End If
                    If dctit.Contains("SocProy") = False Then
                        dctit.Add("SocProy", b.Sociedades.RazonSocial)
                    End If
                    'UNA solo para el ultimo colegiado
                    Dim ColegioSociedad As String = ""
                    If b.Sociedades.Enumeraciones1 Is Nothing = False Then
                        ColegioSociedad = b.Sociedades.Enumeraciones1.Descripcion
                    End If
                    If dctit.Contains("ArqCol4COA") = False Then
                        dctit.Add("ArqCol4COA", ColegioSociedad)
                    End If

                End If
            Next

            'hasta 2 propietarios
            c = 0
            ' Same slicing with two owners per page. Example: PaginaActual=2 with 3 owners gives i
            ' from 3 to Min(4,3)=3, so only slot P1 is filled and the P2 fields stay empty.
            For i = 1 + (PaginaActual - 1) * 2 To Math.Min(2 + (PaginaActual - 1) * 2, Propies.Count)
                Dim b As bdCOASVD.Propiedades = Propies(i - 1)
                c = c + 1

                dctit.Add("P" & Trim(Str(c)) & "Nombre", b.Entidades.RazonSocial)
                dctit.Add("P" & Trim(Str(c)) & "NIF", b.Entidades.CIF.NothingAVacio)
                ' When a domicile type id is set, its description is prefixed to the address.
                ' Otherwise only the address is used.
                dctit.Add("P" & Trim(Str(c)) & "Domicilio", If(b.Entidades.idTipoDomicilio.HasValue, b.Entidades.Enumeraciones1.Descripcion.NothingAVacio & " " & b.Entidades.Domicilio.NothingAVacio, b.Entidades.Domicilio.NothingAVacio))
                dctit.Add("P" & Trim(Str(c)) & "Poblac", b.Entidades.Poblacion.NothingAVacio)
                dctit.Add("P" & Trim(Str(c)) & "Provin", b.Entidades.Provincia.NothingAVacio)
                dctit.Add("P" & Trim(Str(c)) & "CodPos", b.Entidades.CodigoPostal.NothingAVacio)
                dctit.Add("P" & Trim(Str(c)) & "Telef", b.Entidades.Telefono1.NothingAVacio)
                dctit.Add("P" & Trim(Str(c)) & "Email", b.Entidades.Email.NothingAVacio)
                dctit.Add("P" & Trim(Str(c)) & "RepreNombre", b.Entidades.Representante)
                dctit.Add("P" & Trim(Str(c)) & "RepreNIF", b.Entidades.CIFRepresentante)
                dctit.Add("P" & Trim(Str(c)) & "RepreEnCalidad", b.Entidades.RepresentanteComo)

            Next

            ' Bloque de trabajos
            dctit.Add("TrabClase", Doc.Trabajos.ClaseTrabajo.ToString)
            dctit.Add("DatProyNom", Doc.NombreProyectistaYODirector.NothingAVacio & ". " & _
                      Doc.TitulacionProyectistaYODirector.NothingAVacio)
            dctit.Add("DatProyTrab", Doc.DescripcionTrabajoProyectistaYODirector.NothingAVacio)
            Dim TipoVia As String = If(Doc.Trabajos.Enumeraciones3 Is Nothing, "", Doc.Trabajos.Enumeraciones3.Descripcion)
            dctit.Add("TrabEmplaza", Trim(TipoVia & " " & Doc.Trabajos.Domicilio))
            dctit.Add("TrabCodPos", Doc.Trabajos.CodigoPostal.ToString)
            dctit.Add("TrabPoblac", Doc.Trabajos.Municipios.Nombre)
            dctit.Add("TrabProvin", Doc.Trabajos.Municipios.Provincias.Nombre)
            dctit.Add("RefCat", Doc.Trabajos.ReferenciaCatastral.NothingAVacio)
            ' Phase flags are the union over all architects, and Contains keeps a second architect
            ' in the same phase from adding the key again. PorcentajePROYECTO above zero marks
            ' both TrabPBas and TrabPEje. PorcentajeFUNICA marks TrabOtras and copies
            ' DescripcionFaseUnica.
            For Each b As bdCOASVD.ArqInter In Doc.ArqInter
                If b.PorcentajePBASICO > 0 And dctit.Contains("TrabPBas") = False Then dctit.Add("TrabPBas", "Sí")
                If b.PorcentajePEJECUCION > 0 And dctit.Contains("TrabPEje") = False Then dctit.Add("TrabPEje", "Sí")
                If b.PorcentajeDIREOBRA > 0 And dctit.Contains("TrabDirObra") = False Then dctit.Add("TrabDirObra", "Sí")
                If b.PorcentajeDIREEJEC > 0 And dctit.Contains("TrabDirEje") = False Then dctit.Add("TrabDirEje", "Sí")
                If b.PorcentajeESSEBSS > 0 And dctit.Contains("TrabESS") = False Then dctit.Add("TrabESS", "Sí")
                If b.PorcentajeCOOSS > 0 And dctit.Contains("TrabCoor") = False Then dctit.Add("TrabCoor", "Sí")

                If b.PorcentajePROYECTO > 0 Then
                    If dctit.Contains("TrabPBas") = False Then dctit.Add("TrabPBas", "Sí")
                    If dctit.Contains("TrabPEje") = False Then dctit.Add("TrabPEje", "Sí")
                End If
                If b.PorcentajeFUNICA > 0 Then
                    If dctit.Contains("TrabOtras") = False Then dctit.Add("TrabOtras", "Sí")
                    If dctit.Contains("TrabFaseOtras") = False Then dctit.Add("TrabFaseOtras", Doc.DescripcionFaseUnica)
                End If
            Next b
            ' Only the first collaborator is printed; any others are ignored.
            If Colabs.Count > 0 Then
                Dim bCol As bdCOASVD.Colaboradores = Colabs(0)
                If dctit.Contains("DatOtrosNom") = False Then dctit.Add("DatOtrosNom", bCol.Entidades.RazonSocial & ". " & _
                      bCol.Entidades.Titulacion.NothingAVacio)
                If dctit.Contains("DatOtrosTrab") = False Then dctit.Add("DatOtrosTrab", bCol.DescripcionTrabajo.NothingAVacio)
            End If

            'Texto costes PEM y honos
            Dim TextoCostes As String = ""
            ' Joins the two cost shares with " y " only when both are positive. Example: 60 and 40
            ' give "60% a cargo del/los Arquitecto/s y 40% a cargo del/los promotor/es". If both
            ' are zero the field is an empty string.
            If Doc.CosteArquitecto > 0 Then
                TextoCostes &= Doc.CosteArquitecto.ToString & "% a cargo del/los Arquitecto/s"
                If Doc.CostePromotor > 0 Then TextoCostes &= " y "
            End If
            If Doc.CostePromotor > 0 Then
                TextoCostes &= Doc.CostePromotor.ToString & "% a cargo del/los promotor/es"
            End If
            dctit.Add("ConPreSer1", TextoCostes)


            ' The total counts the SV half only when an SV path was given. Pagina2 offsets by the
            ' page count because the merge places all CE pages before all SV pages. Example: page
            ' 2 of 2 with an SV path gives "Página 2 de 4" and "Página 4 de 4".
            dctit.Add("Pagina1", "Página " & PaginaActual.ToString & " de " & (NumeroPaginasTotal * (1 + If(DocumentoDestinoSV <> "", 1, 0))).ToString)
            dctit.Add("Pagina2", "Página " & (PaginaActual + NumeroPaginasTotal).ToString & " de " & (NumeroPaginasTotal * (1 + If(DocumentoDestinoSV <> "", 1, 0))).ToString)

            dctit.Add("FECHA-Ciudad", "SEVILLA")
            dctit.Add("Dia", Fecha_Firma.Day.ToString)
            dctit.Add("Mes", Fecha_Firma.MesCastellano)
            dctit.Add("Año", Fecha_Firma.Year.ToString)

            Dim SufijoInter As String = ""
            If Doc.Trabajos.ServicioInterterritorial = True Then SufijoInter = "_INTER"
            ' Both branches fill the same dctit table; only the embedded template pair differs.
            ' RellenaFormularioPDF returns the filled PDF as bytes, and Array2Fichero writes those
            ' bytes to the given path.
            If Doc.Trabajos.ServicioInterterritorial = True Then
                'Para las interterritoriales no tenemos el certificado de la comunicación de encargo por lo que la solicitud de visado no la mandar hasta que se tenga la recepción de salida en la comunicación de encargo.
                PKICOAS.UtilsBArray.Array2Fichero(TSpdfUtils.pdf.RellenaFormularioPDF(My.Resources.COMENCARGO_INTER, dctit, True), "", DocumentoDestinoCE, False)
                PKICOAS.UtilsBArray.Array2Fichero(TSpdfUtils.pdf.RellenaFormularioPDF(My.Resources.SOLVISADO_INTER, dctit, True), "", DocumentoDestinoSV, False)
            Else
                PKICOAS.UtilsBArray.Array2Fichero(TSpdfUtils.pdf.RellenaFormularioPDF(My.Resources.COMENCARGO, dctit, True), "", DocumentoDestinoCE, False)
                PKICOAS.UtilsBArray.Array2Fichero(TSpdfUtils.pdf.RellenaFormularioPDF(My.Resources.SOLVISADO, dctit, True), "", DocumentoDestinoSV, False)
            End If
            bd.Dispose()

        Catch ex As Exception
            ' Rewrapping keeps the same message and the original exception as InnerException, so
            ' the calling wrapper receives it and rethrows it again.
            Throw New Exception(ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Está metido en Comun por el tema PDFs, bindigns etc
    ''' </summary>
    ''' <param name="Doc"></param>
    ''' <param name="DocumentoDestino">Si ya existe, se sobre-escribe SIN avisar. Solo es el path, y las extensiones se ponen solas internamente</param>
    Friend Shared Sub CreaComunicacionEncargo(Doc As bdCOASVD.Documentos, DocumentoDestino As String, Fecha_Firma As Date)

        Try

            Dim AI As Integer = Doc.ArqInter.Count
            Dim PR As Integer = Doc.Propiedades.Count
            Dim c, NumeroDocumentosAJuntar As Integer, DocDestinoCE As String, DocDestinoSV As String

            Dim DocumentoTEMPORAL As String = ""


            Dim acr As String = ""
            Dim act As Integer = 1
            Dim CrearPdfCE As Boolean = False

            ' More than three architects or two owners needs several pages, and the page count is
            ' the larger of the two ceilings. Example: 7 architects and 3 owners give Max(3, 2) =
            ' 3 pages.
            If AI > 3 Or PR > 2 Then
                NumeroDocumentosAJuntar = Math.Max(AI \ 3 + If(AI Mod 3 > 0, 1, 0), PR \ 2 + If(PR Mod 2 > 0, 1, 0))
                ' The first half of the array holds the CE pages in order and the second half the
                ' SV pages. The merged file therefore has every communication page followed by
                ' every visa-request page, which matches the Pagina2 numbering.
                Dim DocumentosAJuntar(NumeroDocumentosAJuntar * 2 - 1) As String

                For c = 1 To NumeroDocumentosAJuntar
                    ' Intermediate names append the page number and _CE or _SV to the
                    ' destination's base name in the same folder. Existing files are deleted
                    ' first, so stale pages from an earlier run are never merged.
                    DocDestinoCE = Path.GetDirectoryName(DocumentoDestino) & "\" & Path.GetFileNameWithoutExtension(DocumentoDestino) & c.ToString & "_CE.pdf"
                    If File.Exists(DocDestinoCE) = True Then File.Delete(DocDestinoCE)
                    DocDestinoSV = Path.GetDirectoryName(DocumentoDestino) & "\" & Path.GetFileNameWithoutExtension(DocumentoDestino) & c.ToString & "_SV.pdf"
                    If File.Exists(DocDestinoSV) = True Then File.Delete(DocDestinoSV)
                    CreaComunicacionEncargo(c, NumeroDocumentosAJuntar, Doc.idDocumento, DocDestinoCE, DocDestinoSV, Fecha_Firma)
                    DocumentosAJuntar(c - 1) = DocDestinoCE
                    DocumentosAJuntar(c - 1 + NumeroDocumentosAJuntar) = DocDestinoSV
                Next

                ' DocumentoDestino is written by the merge itself, so no intermediate file carries
                ' its exact name.
                TSpdfUtils.pdf.UnePdfs(DocumentosAJuntar, DocumentoDestino, True, True, , True)

                'limpieza
                For c = 1 To NumeroDocumentosAJuntar
                    DocDestinoCE = Path.GetDirectoryName(DocumentoDestino) & "\" & Path.GetFileNameWithoutExtension(DocumentoDestino) & c.ToString & "_CE.pdf"
                    If File.Exists(DocDestinoCE) = True Then File.Delete(DocDestinoCE)
                Next
                For c = 1 To NumeroDocumentosAJuntar
                    DocDestinoSV = Path.GetDirectoryName(DocumentoDestino) & "\" & Path.GetFileNameWithoutExtension(DocumentoDestino) & c.ToString & "_SV.pdf"
                    If File.Exists(DocDestinoSV) = True Then File.Delete(DocDestinoSV)
                Next

            Else
                Dim DocumentosAJuntar(1) As String
                ' With at most three architects and two owners one page is enough. The
                ' intermediates use 0 in their names, and the page routine is told it is page 1 of
                ' 1.
                DocDestinoCE = Path.GetDirectoryName(DocumentoDestino) & "\" & Path.GetFileNameWithoutExtension(DocumentoDestino) & "0_CE.pdf"
                If File.Exists(DocDestinoCE) = True Then File.Delete(DocDestinoCE)
                DocDestinoSV = Path.GetDirectoryName(DocumentoDestino) & "\" & Path.GetFileNameWithoutExtension(DocumentoDestino) & "0_SV.pdf"
                If File.Exists(DocDestinoSV) = True Then File.Delete(DocDestinoSV)
                CreaComunicacionEncargo(1, 1, Doc.idDocumento, DocDestinoCE, DocDestinoSV, Fecha_Firma)
                DocumentosAJuntar(0) = DocDestinoCE
                DocumentosAJuntar(1) = DocDestinoSV
                TSpdfUtils.pdf.UnePdfs(DocumentosAJuntar, DocumentoDestino, True, True, , True)
                File.Delete(DocDestinoCE)
                File.Delete(DocDestinoSV)
            End If

            If CrearPdfCE = True Then
                File.Delete(DocumentoTEMPORAL)
            End If

            ' Stamps the executing assembly's version under two keys, plus the owner and architect
            ' counts, as custom properties on the merged destination file.
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim dc As New Hashtable
            dc.Add("VERSIONES.CREADORPDF", assembly.GetName.Version.ToString)
            dc.Add("ORIGINAL_COLEGIADO.NUMERO_PROMOTORES", PR.ToString)
            dc.Add("ORIGINAL_COLEGIADO.NUMERO_ARQUITECTOS", AI.ToString)
            dc.Add("VERSIONES.EXE", assembly.GetName.Version.ToString)
            TSpdfUtils.pdf.AñadePropiedadesAPdf(DocumentoDestino, dc)


        Catch ex As Exception
            ' Same rewrap as the page routine, so the caller receives a plain Exception whose
            ' InnerException is the original failure.
            Throw New Exception(ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same paging rule as the encargo wrapper, but each page produces a single _CI file
    ''' and there is no second half to order. The merged result therefore lists the pages in page
    ''' order.
    ''' </summary>
    Friend Shared Sub CreaSolRegistro(Doc As bdCOASVD.Documentos, DocumentoDestino As String, Fecha_Firma As Date)

        Try

            Dim AI As Integer = Doc.ArqInter.Count
            Dim PR As Integer = Doc.Propiedades.Count
            Dim c, NumeroDocumentosAJuntar As Integer, DocDestinoCI As String

            Dim DocumentoTEMPORAL As String = ""


            Dim acr As String = ""
            Dim act As Integer = 1
            Dim CrearPdfCE As Boolean = False

            If AI > 3 Or PR > 2 Then
                NumeroDocumentosAJuntar = Math.Max(AI \ 3 + If(AI Mod 3 > 0, 1, 0), PR \ 2 + If(PR Mod 2 > 0, 1, 0))
                Dim DocumentosAJuntar(NumeroDocumentosAJuntar - 1) As String

                For c = 1 To NumeroDocumentosAJuntar
                    DocDestinoCI = Path.GetDirectoryName(DocumentoDestino) & "\" & Path.GetFileNameWithoutExtension(DocumentoDestino) & c.ToString & "_CI.pdf"
                    If File.Exists(DocDestinoCI) = True Then File.Delete(DocDestinoCI)
                    CreaSolRegistro(c, NumeroDocumentosAJuntar, Doc.idDocumento, DocDestinoCI, Fecha_Firma)
                    DocumentosAJuntar(c - 1) = DocDestinoCI
                Next

                TSpdfUtils.pdf.UnePdfs(DocumentosAJuntar, DocumentoDestino, True, True, , True)

                'limpieza
                For c = 1 To NumeroDocumentosAJuntar
                    DocDestinoCI = Path.GetDirectoryName(DocumentoDestino) & "\" & Path.GetFileNameWithoutExtension(DocumentoDestino) & c.ToString & "_CI.pdf"
                    If File.Exists(DocDestinoCI) = True Then File.Delete(DocDestinoCI)
                Next

            Else
                ' A single page is written straight to DocumentoDestino, with no intermediate file
                ' and no merge.
                CreaSolRegistro(1, 1, Doc.idDocumento, DocumentoDestino, Fecha_Firma)
            End If

            If CrearPdfCE = True Then
                File.Delete(DocumentoTEMPORAL)
            End If

            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim dc As New Hashtable
            dc.Add("VERSIONES.CREADORPDF", assembly.GetName.Version.ToString)
            dc.Add("ORIGINAL_COLEGIADO.NUMERO_PROMOTORES", PR.ToString)
            dc.Add("ORIGINAL_COLEGIADO.NUMERO_ARQUITECTOS", AI.ToString)
            dc.Add("VERSIONES.EXE", assembly.GetName.Version.ToString)
            ' The properties are added after the merge or the direct write, so they land on the
            ' final file in both branches.
            TSpdfUtils.pdf.AñadePropiedadesAPdf(DocumentoDestino, dc)

        Catch ex As Exception
            ' Unlike the encargo wrapper, this one shows the failure in a message box and swallows
            ' it. The caller returns normally and cannot tell whether DocumentoDestino was
            ' written.
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub


End Class
