' Fills a PDF registration-request form and opens a member's document file, downloading it on
' request. CreaSolRegistro reads a document's architects, property entities and work data, then
' writes the filled form to a path. AbreFicheroColegiado builds a local path from the document and
' either opens the file, extracts it from a signed copy, or records a download request and starts
' reception. Both methods open their own connection. The shared idColegiado must be set before
' AbreFicheroColegiado runs, because download requests are filtered and stamped with it.
Imports bdCOASVD
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports PKICOAS
Imports tsl5.Extensiones
Partial Public Class Comun
    ''' <summary>
    ''' Identifies the current member for download requests; shared by every caller of this class.
    ''' </summary>
    Friend Shared idColegiado As Integer

    ''' <summary>
    ''' PaginaActual is 1-based, and each page shows up to three architects and two entities. Form
    ''' fields are gathered in a Hashtable whose keys must match the SOLREG form's field names.
    ''' </summary>
    Friend Shared Sub CreaSolRegistro(PaginaActual As Integer, NumeroPaginasTotal As Integer, idDocumento As Integer, DocumentoDestino As String, Fecha_Firma As Date)
        Try
            Dim Campos As New Hashtable
            Dim bd As COASVDEntities
            bd = Utilidades.NuevaConexion(Utilidades.bdSOLDEREL, False)
            With bd
                Dim ais = (From ai In .ArqInter
                    Where ai.idDocumento = idDocumento
                    ).ToList
                Dim Propiedades = (From pr In .Propiedades
                    Where pr.idDocumento = idDocumento
                    ).ToList
                ' First throws if no row matches, so an unknown idDocumento fails here and is
                ' rethrown by the catch below.
                Dim Documento = (From doc In .Documentos
                    Where doc.idDocumento = idDocumento
                           ).First
                Dim Trabajo = (From doc In .Documentos
                               Where doc.idDocumento = idDocumento
                               Select doc.Trabajos
                               ).First
                Dim Indice As Integer
                Dim i = 0
                ' Selects this page's slice of architects. For example, page 2 with 5 architects
                ' gives Ini 4 and Fin min(6,5)=5, so two slots are filled. If Fin is below Ini,
                ' the loop is skipped and no architect fields are set.
                Dim Ini = 1 + (PaginaActual - 1) * 3
                Dim Fin = Math.Min(3 + (PaginaActual - 1) * 3, ais.Count)
                For Indice = Ini To Fin
                    Dim Col = ais(Indice - 1).Colegiados
                    Dim COA = If(Col.ColegioResidencia Is Nothing, "", Col.ColegioResidencia.Descripcion)
                    ' i restarts at 1 on every page, so keys are always Coleg1 to Coleg3 whatever
                    ' the page.
                    i += 1
                    Campos.Add("Coleg" & Trim(Str(i)), Col.Nombre & " " & Col.Apellidos)
                    Campos.Add("Coleg" & Trim(Str(i)) & "Num", Col.NumeroColegiado)
                    Campos.Add("Coleg" & Trim(Str(i)) & "COA", COA)
                    ' Only the first company found on the page fills the Coleg4 slot. The Contains
                    ' check avoids the exception Hashtable.Add throws on a duplicate key, and i
                    ' never reaches 4, so the slot cannot clash with an architect.
                    If ais(Indice - 1).Sociedades IsNot Nothing _
                            AndAlso Not Campos.Contains("Coleg4Num") Then
                        Campos.Add("Coleg4Num", ais(Indice - 1).Sociedades.NumeroRegistro.ToString)
                        Campos.Add("Coleg4", ais(Indice - 1).Sociedades.RazonSocial)
                        Dim Colegio = ""
                        If ais(Indice - 1).Sociedades.Enumeraciones1 IsNot Nothing Then
                            Colegio = ais(Indice - 1).Sociedades.Enumeraciones1.Descripcion
                        End If
                        Campos.Add("Coleg4COA", Colegio)
                    End If
                Next

                Campos.Add("Descrip", Trabajo.ClaseTrabajo.ToString)
                If Trabajo.EntidadConvocante.NothingAVacio <> "" Then Campos.Add("EntidadConvocante", Trabajo.EntidadConvocante)
                Campos.Add("Empla", If(Trabajo.Enumeraciones3 Is Nothing, "", Trabajo.Enumeraciones3.Descripcion.ToString & " ") & Trabajo.Domicilio.NothingAVacio)
                Campos.Add("CP", Trabajo.CodigoPostal.NothingAVacio)
                Campos.Add("Poblac", If(Trabajo.Municipios Is Nothing, "", Trabajo.Municipios.Nombre))
                Campos.Add("Provin", If(Trabajo.Municipios Is Nothing, "", Trabajo.Municipios.Provincias.Nombre))

                'Entidades
                i = 0
                ' Same paging as the architects, but two per page. For example, page 2 with 3
                ' properties gives Ini2 3 and Fin2 min(4,3)=3, so one entity is filled.
                Dim Ini2 = 1 + (PaginaActual - 1) * 2
                Dim Fin2 = Math.Min(2 + (PaginaActual - 1) * 2, Propiedades.Count)

                For Indice = Ini2 To Fin2
                    Dim Prop = Propiedades(Indice - 1)
                    i += 1
                    Dim id As String
                    ' The first entity on a page uses unprefixed keys such as EncarNombre, and the
                    ' second uses keys prefixed with 2. At most two iterations run, so id is
                    ' always set.
                    If i = 1 Then id = ""
                    If i = 2 Then id = "2"
                    Campos.Add(id & "EncarNombre", If(Prop.Entidades Is Nothing, "", Prop.Entidades.RazonSocial))
                    Campos.Add(id & "EncarNIF", If(Prop.Entidades Is Nothing, "", Prop.Entidades.CIF.NothingAVacio))
                    ' Street type and address are joined with a space, so an entity with neither
                    ' still yields a single space.
                    Campos.Add(id & "EncarDomi", If(Prop.Entidades Is Nothing OrElse Prop.Entidades.Enumeraciones1 Is Nothing, "", Prop.Entidades.Enumeraciones1.Descripcion.NothingAVacio) & " " _
                               & If(Prop.Entidades Is Nothing, "", Prop.Entidades.Domicilio.NothingAVacio))
                    Campos.Add(id & "EncarPoblac", If(Prop.Entidades Is Nothing, "", Prop.Entidades.Poblacion.NothingAVacio))
                    Campos.Add(id & "EncarProv", If(Prop.Entidades Is Nothing, "", Prop.Entidades.Provincia.NothingAVacio))
                    Campos.Add(id & "EncarCP", If(Prop.Entidades Is Nothing, "", Prop.Entidades.CodigoPostal.NothingAVacio))
                    Campos.Add(id & "EncarTel", If(Prop.Entidades Is Nothing, "", Prop.Entidades.Telefono1.NothingAVacio))
                    Campos.Add(id & "EncarEmail", If(Prop.Entidades Is Nothing, "", Prop.Entidades.Email.NothingAVacio))
                    Campos.Add(id & "EncarRepNombre", If(Prop.Entidades Is Nothing, "", Prop.Entidades.Representante.NothingAVacio))
                    Campos.Add(id & "EncarRepNIF", If(Prop.Entidades Is Nothing, "", Prop.Entidades.CIFRepresentante.NothingAVacio))
                    Campos.Add(id & "EncarRepEnCalidad", If(Prop.Entidades Is Nothing, "", Prop.Entidades.RepresentanteComo.NothingAVacio))
                Next

                ' Day and month come from the signature date, but the year comes from the
                ' document's creation date. Mod 100 keeps only the last two digits with no zero
                ' padding, and FechaCreacion must have a value.
                Campos.Add("Dia", Fecha_Firma.Day.ToString)
                Campos.Add("Mes", Fecha_Firma.MesCastellano)
                Campos.Add("Anno", Documento.FechaCreacion.Value.Year Mod 100)

            End With
            ' The filled form bytes are written to DocumentoDestino.
            PKICOAS.UtilsBArray.Array2Fichero(TSpdfUtils.pdf.RellenaFormularioPDF(My.Resources.SOLREG, Campos, True), "", DocumentoDestino, False)
        Catch ex As Exception
            ' Wraps the exception with its original message and keeps the cause as the inner
            ' exception.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Does nothing for unsaved records, those with idFicheroColegiado 0 or less.
    ''' DocumentacionAdjunta selects the attachments PDF (_DA) instead of the main one; it is
    ''' ignored for the zip classes.
    ''' </summary>
    Friend Shared Sub AbreFicheroColegiado(fc As FicherosColegiados, DocumentacionAdjunta As Boolean)
        Dim bd As COASVDEntities = Utilidades.NuevaConexion(Utilidades.bdSOLDEREL, False)
        Try
            If fc.idFicheroColegiado > 0 Then
                Dim Fichero As String
                Dim FicheroFirmado As String
                ' Aviso controls whether Fichero is opened at the end. Any path that only queues a
                ' download clears it.
                Dim Aviso = True
                Dim r As String
                If fc.Documentos.NRL.NothingAVacio = "" Then
                    ' Without an NRL the file is named by the document id alone, as the generators name it.
                    r = cap.RutaDatos + "DOCUMENTOS_COLEGIADOS\" & fc.Documentos.idDocumento.ToString
                Else
                    ' NumeroFichero is padded to three digits, so file 7 gives NRL_007.
                    r = cap.RutaDatos + "DOCUMENTOS_COLEGIADOS\" & fc.Documentos.NRL & "_" & fc.NumeroFichero.ToString.PadLeft(3, "0")
                End If
                ' The three project and study classes are stored as zip files, and all other
                ' classes as PDF.
                Select Case fc.Documentos.TiposDocumentos.Clase
                    Case TiposDocumentos.ClaseTipoDocumentoEnum.ProyectoDeEjecucion, TiposDocumentos.ClaseTipoDocumentoEnum.ProyectoBasico _
                        , TiposDocumentos.ClaseTipoDocumentoEnum.EstudioDeSeguridadYSalud
                        Fichero = r & ".zip"
                    Case Else
                        If DocumentacionAdjunta Then Fichero = r & "_DA.pdf" Else Fichero = r & ".pdf"
                End Select

                If Not IO.File.Exists(Fichero) Then
                    If fc.FechaEnvio IsNot Nothing Then

                        ' Asking for attachments on a sent file without a second hash is cancelled
                        ' after the message. The PROCESO_CANCELADO code makes the catch stay
                        ' silent, so no second message appears.
                        If DocumentacionAdjunta And fc.HashFichBase2 = "" Then
                            DXMessageBox.Show("El documento actual no dispone de documentación adjunta", "Atención")
                            Throw New TSException("El documento actual no dispone de documentación adjunta", "PROCESO_CANCELADO.NO_DISPONE_DOCUMENTACION_ADJUNTA", Nothing)
                        End If

                        FicheroFirmado = r & ".fir"
                        If IO.File.Exists(FicheroFirmado) Then
                            ' Extraction is attempted from the signed .fir copy. The flag is False
                            ' only for ProyectoBasico and EstudioDeSeguridadYSalud. Aviso stays
                            ' True, so Fichero is opened afterwards.
                            EnlacePKI.ExtraeContenidoDeFicheroFir(FicheroFirmado, (fc.Documentos.TiposDocumentos.Clase <> TiposDocumentos.ClaseTipoDocumentoEnum.ProyectoBasico) _
                                                                                                    AndAlso (fc.Documentos.TiposDocumentos.Clase <> TiposDocumentos.ClaseTipoDocumentoEnum.EstudioDeSeguridadYSalud _
                                                                                                    ))
                        Else
                            ' A request by this member that is neither downloaded nor cancelled
                            ' means a download is pending, so no duplicate request is added.
                            If (From x In bd.FicherosColegiadosSolicitados Where x.idFicheroColegiado = fc.idFicheroColegiado And x.FechaDescarga = Nothing And x.FechaCancelacion = Nothing And x.idColegiado = idColegiado).Count > 0 Then
                                DXMessageBox.Show("El documento podrá ser visualizado cuando haya finalizado su descarga. Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                                Aviso = False
                            Else
                                Dim Pregunta = DXMessageBox.Show("El documento no está disponible localmente. ¿Desea Descargarlo?", "Atención", System.Windows.MessageBoxButton.YesNo)
                                If Pregunta = System.Windows.MessageBoxResult.Yes Then
                                    Dim col As New FicherosColegiadosSolicitados
                                    ' The request is stamped with the server's time, not the local
                                    ' clock.
                                    col.FechaSolicitud = Utilidades.AhoraSqlServer(bd)
                                    col.idColegiado = idColegiado
                                    col.idFicheroColegiado = fc.idFicheroColegiado
                                    bd.FicherosColegiadosSolicitados.AddObject(col)
                                    bd.SaveChanges()
                                    ' Starts reception right away so the new request is picked up.
                                    Recepcion.Recibir(Nothing, False)
                                    DXMessageBox.Show("El documento podrá ser visualizado cuando haya sido descargado. Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                                End If
                                Aviso = False
                            End If
                        End If

                    Else
                        ' A file that is missing locally and was never sent cannot be fetched, so
                        ' the user must generate it again.
                        DXMessageBox.Show("El documento aún no fue enviado al colegio y puede que se haya generado en otro ordenador. Genérelo de nuevo", "Atención")
                        Throw New TSException("El documento aún no fue enviado al colegio y puede que se haya generado en otro ordenador. Genérelo de nuevo", "PROCESO_CANCELADO.FICHERO_NO_EXISTENTE_NI_ENVIADO", Nothing)
                    End If
                End If
                If Aviso Then
                    ' Process.Start on a file path opens it with its associated application.
                    Process.Start(Fichero)
                End If
            End If
        Catch ex As Exception
            ' Cancellations were already reported to the user, so they are swallowed here.
            If Not TSException.Es(ex, "PROCESO_CANCELADO.*", 0) Then
                ' On a hash mismatch, a fresh download request is queued silently instead of
                ' showing an error.
                If TSException.Es(ex, "ERROR.NO_COINCIDE_HASH", 0) Then
                    Dim col As New FicherosColegiadosSolicitados
                    col.FechaSolicitud = Utilidades.AhoraSqlServer(bd)
                    col.idColegiado = idColegiado
                    col.idFicheroColegiado = fc.idFicheroColegiado
                    bd.FicherosColegiadosSolicitados.AddObject(col)
                    bd.SaveChanges()
                Else
                    DXMessageBox.Show(ex.Message, "Error")
                End If
            End If
        End Try
    End Sub

End Class
