' Builds the Documentos entity that the control edits, and binds it to the layout groups, text
' editors and grids. With no index value, it makes a new document for the work idTr. It either
' clones the newest suitable document of that work or creates an empty one linked to the work.
' With an index value, it loads that document and fills in missing participants from an earlier
' registered one. It reads the shared fields bd, idTr and urlPago, and it sets urlPago from
' configuration before any layout decision uses it.
Imports zendaVex
Imports bdCOASVD
Imports bdCOASVD.Utilidades
Imports PKICOAS
Imports System.IO.Compression
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Xml.Serialization
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Controls
Imports System.Text.Json
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Interop
Imports Microsoft.Win32
Imports bdCOASVD.ayudas
Imports DevExpress.Xpf.LayoutControl

Partial Class ucDocumento
    Inherits UserControl
    Implements tsWPF.IApCabLin

    ''' <summary>
    ''' Returns the prepared document, or whatever ndoc held when an exception was shown. It is
    ''' never thrown to the caller.
    ''' </summary>
    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements tsWPF.IApCabLin.ObtieneDataContext
        Dim ndoc As Documentos = Nothing
        Dim Trabajo As Trabajos
        Dim listaDocs As List(Of Documentos)
        Dim tdoc As List(Of TiposDocumentos)
        Dim Ultimo As Integer?
        ' urlPago is only overwritten when the CONF.URLPAGO enumeration exists, so without it the
        ' field keeps its earlier value.
        Dim confUrlPago As Enumeraciones = bd.Enumeraciones.FirstOrDefault(Function(x) x.Codigo = "CONF.URLPAGO")
        If confUrlPago IsNot Nothing Then urlPago = confUrlPago.ValorAlfabeticoLargo
        Try
            Trabajo = Nothing
            If ValorCampoIndice Is Nothing Then
                ndoc = New Documentos
                'Aseguramos que los campos obligatorios han de estar informados. Si no es cosa de mecáncia de DevExpress que no asume el valor por defecto
                ndoc.ReferenciaPagoAnticipadoAsignada = ""
                ndoc.ReferenciaPagoAnticipado = ""

                Dim estado As Integer = 1
                'El estado informado no puede estar marcado como de Borrado
                listaDocs = (From d In bd.Documentos
                             Where d.idEstado <> estado And d.NRL IsNot Nothing And d.idTrabajo = idTr _
                                         And (d.idTipoDocumento.HasValue AndAlso (d.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or d.TiposDocumentos.Codigo.ToLower = "solicitud de registro"))
                             Order By d.NumeroExpedienteDocumento Descending,
                                      d.NRL Descending).ToList
                ' Fallback for works where no document of these types has an NRL yet. It accepts
                ' any that already has a NumeroExpedienteDocumento.
                If listaDocs.Count = 0 Then
                    listaDocs = (From d In bd.Documentos
                                 Where d.idEstado <> estado And d.idTrabajo = idTr And d.NumeroExpedienteDocumento IsNot Nothing _
                                             AndAlso (d.idTipoDocumento.HasValue AndAlso (d.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or d.TiposDocumentos.Codigo.ToLower = "solicitud de registro"))
                                 Order By d.NumeroExpedienteDocumento Descending,
                                          d.NumeroExpedienteDocumento Descending).ToList
                End If

                ' First throws when idTr has no work. The Catch below then returns the blank
                ' Documentos created above.
                Trabajo = (From t In bd.Trabajos Where t.idTrabajo = idTr).First
                ' The three child collections are loaded before the state change, so they are in
                ' the context and can be re-marked as Added below.
                If listaDocs.Count > 0 Then
                    listaDocs.First.ArqInter.Load()
                    listaDocs.First.Colaboradores.Load()
                    listaDocs.First.Propiedades.Load()
                    ndoc = listaDocs.First
                    ' Clears every per-submission value on the cloned entity, such as type, dates,
                    ' files, amounts, NRL and status. Only the work, participants, properties and
                    ' collaborators are left as the starting point.
                    ndoc.idTipoDocumento = Nothing
                    ndoc.DescripcionTipoDocumento = Nothing
                    ndoc.FechaCreacion = ahoraSqlServer(bd)
                    ndoc.FechaVisado = Nothing
                    ndoc.FechaVisadoPapel = Nothing
                    ndoc.Documento = Nothing
                    ndoc.DocumentoExterno = Nothing
                    ndoc.DocumentoExternoAdjunto = ""
                    ndoc.DocumentoGeneradoExternamente = False
                    ndoc.DocumentoGeneradoExternamenteAdjunto = False
                    ndoc.Estructura = Nothing
                    ndoc.FicheroEscaneado = Nothing
                    ndoc.idEstado = Nothing
                    ndoc.ImporteGastos = 0
                    ndoc.ImportePagoAnticipado = 0
                    ndoc.NRL = Nothing
                    ndoc.NumeroExpedienteDocumento = Nothing
                    ndoc.UltimoEnvio = 0
                    ndoc.VisadoUrgente = Nothing
                    ndoc.idTipoDocumentoSOLDEREL = Nothing
                    ndoc.CodigoVerificacionSeguro = Nothing

                    ' Marking the tracked source entity as Added makes a later save insert it as a
                    ' new row instead of writing these cleared values back over the source
                    ' document.
                    bd.ObjectStateManager.ChangeObjectState(ndoc, EntityState.Added)
                    ' The children are also re-marked as Added, so the copy is saved with its own
                    ' intervention, property and collaborator rows.
                    For Each ArqInter In ndoc.ArqInter
                        bd.ObjectStateManager.ChangeObjectState(ArqInter, EntityState.Added)
                    Next
                    For Each propiedad As bdCOASVD.Propiedades In ndoc.Propiedades
                        bd.ObjectStateManager.ChangeObjectState(propiedad, EntityState.Added)
                    Next
                    For Each colab In ndoc.Colaboradores
                        bd.ObjectStateManager.ChangeObjectState(colab, EntityState.Added)
                    Next
                Else
                    'Associamos al trabajo
                    ndoc.idTrabajo = Trabajo.idTrabajo
                    ' No earlier document to copy, so the empty document is only attached to the
                    ' work.
                    ndoc.Trabajos = Trabajo
                End If


                ' Applies to both branches: a new document always starts without NRL and with the
                ' database server's current time.
                ndoc.NRL = Nothing
                ndoc.FechaCreacion = ahoraSqlServer(bd)
                tdoc = Nothing
            Else
                'Documento ya creado con antelación
                Dim idDoc As Integer = CInt(ValorCampoIndice)
                ' CInt fails on a non-numeric value, and First throws when the id does not exist.
                ' In both cases ndoc is still Nothing when the Catch returns it.
                ndoc = (From r In bd.Documentos Where r.idDocumento = idDoc).First
                If Not ndoc.FicherosColegiados.Any AndAlso ndoc.idEstado = 4 Then
                    'El documento no tiene ficheros de respuesta, al estar Con Deficiencias su estado. Se pasa como en validez
                    ndoc.idEstado = 2
                End If
                Trabajo = ndoc.Trabajos
                ' Participants are only inherited when the document has none, so a document that
                ' already has its own ArqInter rows is left as it is.
                If ndoc.ArqInter.Count = 0 Then

                    ' This filters the work's in-memory Documentos collection, leaving out the
                    ' current document. Only documents with a non-empty NRL count.
                    Dim ListaDocsOld As List(Of Documentos) = (From d In ndoc.Trabajos.Documentos
                                                               Where d.idDocumento <> ndoc.idDocumento AndAlso d.idTipoDocumento IsNot Nothing AndAlso (d.NRL IsNot Nothing AndAlso d.NRL <> "" AndAlso (d.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or d.TiposDocumentos.Codigo.ToLower = "solicitud de registro"))
                                                               Order By d.idDocumento Descending).ToList
                    ' The list is ordered by descending idDocumento, so the newest registered
                    ' document of these types is the source. For example, with ids 12 and 30,
                    ' document 30 is used.
                    If ListaDocsOld.Count > 0 Then
                        'se coge el último completo con registro
                        Dim docOld As Documentos = ListaDocsOld.First
                        'Mantenemos los datos personales del colegiado
                        For Each ArqInterTemp As bdCOASVD.ArqInter In docOld.ArqInter
                            ' Unlike the new-document path, new ArqInter entities are created
                            ' field by field and pointed at ndoc's idDocumento, because ndoc
                            ' already exists and the old document must keep its own rows. Two old
                            ' interventions give two new ones.
                            Dim nArqInter As New bdCOASVD.ArqInter
                            nArqInter.idColegiado = ArqInterTemp.idColegiado
                            nArqInter.idDocumento = ndoc.idDocumento
                            nArqInter.idSdad = ArqInterTemp.idSdad
                            nArqInter.idTipoIntervencion = ArqInterTemp.idTipoIntervencion
                            nArqInter.PorcentajeCOOSS = ArqInterTemp.PorcentajeCOOSS
                            nArqInter.PorcentajeDIREEJEC = ArqInterTemp.PorcentajeDIREEJEC
                            nArqInter.PorcentajeDIREOBRA = ArqInterTemp.PorcentajeDIREOBRA
                            nArqInter.PorcentajeESSEBSS = ArqInterTemp.PorcentajeESSEBSS
                            nArqInter.PorcentajeFUNICA = ArqInterTemp.PorcentajeFUNICA
                            nArqInter.PorcentajeIntervencion = ArqInterTemp.PorcentajeIntervencion
                            nArqInter.PorcentajePBASICO = ArqInterTemp.PorcentajePBASICO
                            nArqInter.PorcentajePEJECUCION = ArqInterTemp.PorcentajePEJECUCION
                            nArqInter.PorcentajePROYECTO = ArqInterTemp.PorcentajePROYECTO
                            nArqInter.TipoIntervencionHP = ArqInterTemp.TipoIntervencionHP

                            ndoc.ArqInter.Add(nArqInter)
                        Next
                        For Each colaborador As bdCOASVD.Colaboradores In docOld.Colaboradores
                            ' Only the description and entity are copied for each collaborator.
                            Dim ncol As New bdCOASVD.Colaboradores
                            ncol.DescripcionTrabajo = colaborador.DescripcionTrabajo
                            ncol.idDocumento = ndoc.idDocumento
                            ncol.idEntidad = colaborador.idEntidad
                            ndoc.Colaboradores.Add(ncol)
                        Next
                        'Se mantienen las propiedades
                        For Each propiedad As bdCOASVD.Propiedades In docOld.Propiedades
                            ' Ownership share and entity are copied, so the new document starts
                            ' with the same property split as the old one.
                            Dim nProp As New bdCOASVD.Propiedades
                            nProp.idEntidad = propiedad.idEntidad
                            nProp.Participacion = propiedad.Participacion
                            nProp.idDocumento = ndoc.idDocumento
                            ndoc.Propiedades.Add(nProp)
                        Next
                    End If


                End If
            End If


            'Operación de asignación del datacontext
            tbEstado.DataContext = ndoc
            ' Location and identification groups bind to the work, not to the document, so editing
            ' them changes the shared Trabajos entity.
            lgLocalizacion.DataContext = ndoc.Trabajos
            lgDatosIdentificativos.DataContext = ndoc.Trabajos
            teNRL.DataContext = ndoc
            teNED.DataContext = ndoc
            teClaveDescarga.DataContext = ndoc
            ' Both grids bind to the live entity collections, so rows added above, such as copied
            ' interventions, show up immediately.
            gcFirmas.ItemsSource = ndoc.ArqInter
            gcficheroscolegiados.ItemsSource = ndoc.FicherosColegiados
            ' Any nonzero idColegiado takes this branch, which lists the files for the logged-in
            ' member's NIF. Zero shows the college-wide list.
            If Comun.idColegiado Then
                Dim NifActual As String
                'Localizamos el NIF del colegiado logado
                NifActual = (From x In bd.Colegiados Where x.idColegiado = Comun.idColegiado).First.NIF
                gcFicherosColegio.ItemsSource = Comun.ObtieneFicherosDocumento(ndoc, NifActual)
            Else
                ' College files whose HASH is the literal "NO DISPONIBLE" are hidden from the
                ' grid.
                gcFicherosColegio.ItemsSource = (From X In ndoc.FicherosColegio Where X.HASH <> "NO DISPONIBLE").ToList
            End If
            ' Visa works never show payment data. All other work types are relabelled as SOLDEREL
            ' registrations and offer web payment.
            If ndoc.Trabajos.Enumeraciones.Codigo = "TIPTRA.VISADO" Then
                lgDatosPago.Visibility = Visibility.Collapsed
                btPagarViaWeb.Visible = False
            Else
                ' For non-visa works the urgent option is hidden and the file-number field is
                ' relabelled.
                liVisadoUrgente.Visibility = Visibility.Collapsed
                liExpedienteDoc.Label = "Nº Registro SOLDEREL:"

                btPagarViaWeb.Visible = True
                ' When a web payment URL is configured, the manual prepayment reference and amount
                ' fields are hidden and only the web payment button stays. With no URL, both
                ' fields remain visible.
                If urlPago <> "" Then
                    liReferenciaPagoAnticipado.Visibility = Visibility.Collapsed
                    liImportePagoAnticipado.Visibility = Visibility.Collapsed
                End If
            End If


            Return ndoc
        Catch ex As Exception
            ' The message and stack trace are shown to the user instead of being thrown. The title
            ' names EstableceDataContext, not this method.
            DXMessageBox.Show(ex.Message & vbCrLf & ex.StackTrace, "Error en EstableceDataContext")
            Return ndoc
        End Try
    End Function

End Class
