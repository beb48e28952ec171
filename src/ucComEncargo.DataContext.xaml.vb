' Builds the document entity this control edits and wires it into the screen. With no index value
' it prepares a new professional engagement notice: it copies the most recent document of work
' idTr as a template, or starts a blank one tied to that work. With an index value it loads the
' existing document by id. It then binds the document, its work and its child collections to the
' controls, and fills the member combo from either every active member or a narrower related set.
' Finally it shows or hides each phase percentage column according to the work's group.
Imports bdCOASVD
Imports System.Data.Entity
Imports TSpdfUtils
Imports tsUtilsPDF
Imports tsWPF
Imports tsl5
Imports tsUtility
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors.Popups
Imports bdLocalVD
Imports tsWPF.Utilidades
Imports System.Windows.Markup
Imports System.Data.Common
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.XtraPrinting

Partial Public Class ucComEncargo
    Inherits UserControl
    Implements IApCabLin

    ''' <summary>
    ''' A Nothing index means a new document; any other value must convert with CInt to a document
    ''' id. Every exception is caught here and shown in a message box, and Documento is returned as
    ''' it stood, which may be Nothing or only partly bound.
    ''' </summary>
    Public Function ObtieneDataContext(ByVal ValorCampoIndice As Object, Optional ByVal BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
        Dim Documento As Documentos = Nothing
        Try
            If ValorCampoIndice Is Nothing Then
                Documento = New Documentos
                Documento.ReferenciaPagoAnticipadoAsignada = ""
                Documento.ReferenciaPagoAnticipado = ""
                ' Ordering by FechaCreacion descending makes Docs.First the work's newest
                ' document, which becomes the template.
                Dim Docs = (From d In bd.Documentos Where d.idTrabajo = idTr Order By d.FechaCreacion Descending).ToList
                If Docs.Count > 0 Then
                    ' The child collections are loaded first so they are in the context and can be
                    ' re-marked as Added along with the document.
                    Docs.First.ArqInter.Load()
                    Docs.First.Colaboradores.Load()
                    Docs.First.Propiedades.Load()
                    Documento = Docs.First
                    ' Changing the loaded entity and its children to Added makes Entity Framework
                    ' insert them as new rows on save rather than update the template document.
                    bd.ObjectStateManager.ChangeObjectState(Documento, System.Data.EntityState.Added)

                    For Each p In Documento.ArqInter
                        bd.ObjectStateManager.ChangeObjectState(p, System.Data.EntityState.Added)
                    Next

                    For Each pr In Documento.Propiedades
                        bd.ObjectStateManager.ChangeObjectState(pr, System.Data.EntityState.Added)
                    Next

                    For Each col In Documento.Colaboradores
                        bd.ObjectStateManager.ChangeObjectState(col, System.Data.EntityState.Added)
                    Next
                    ' First throws when no document type with this code exists for the work's
                    ' group, and the outer Catch handles it.
                    Documento.idTipoDocumento = (From td In bd.TiposDocumentos Where td.Codigo = "COMUN.ENCARGO PROF." And td.idGrupoTrabajo = Documento.Trabajos.idGrupoTrabajo Select td).First.idTipoDocumento
                    ' These identifiers belonged to the template document, so they are cleared
                    ' before the copy is used.
                    Documento.NumeroExpedienteDocumento = Nothing
                    Documento.CodigoVerificacionSeguro = Nothing
                    Documento.NRL = Nothing
                    Documento.Estructura = Nothing
                    Documento.idTipoDocumentoSOLDEREL = Nothing
                Else
                    ' First throws if work idTr does not exist.
                    Dim Tr1 = (From t In bd.Trabajos Where t.idTrabajo = idTr).First
                    Documento.idTrabajo = Tr1.idTrabajo
                    Documento.Trabajos = Tr1
                    Documento.idTipoDocumento = (From td In bd.TiposDocumentos Where td.Codigo = "COMUN.ENCARGO PROF." And td.idGrupoTrabajo = Tr1.idGrupoTrabajo Select td).First.idTipoDocumento
                End If
                ' NRL is cleared in both new-document paths, and the creation date comes from
                ' AhoraSqlServer(bd).
                Documento.NRL = Nothing
                Documento.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
            Else
                Dim idDoc As Integer = CInt(ValorCampoIndice)
                Documento = (From r In bd.Documentos Where r.idDocumento = idDoc).First
                ' An existing document in state 4 with no member files goes back to state 2, e.g.
                ' idEstado 4 with an empty FicherosColegiados becomes 2. The change stays in the
                ' context until it is saved.
                If Not Documento.FicherosColegiados.Any AndAlso Documento.idEstado = 4 Then
                    Documento.idEstado = 2
                End If
            End If
            Me.apCL.DataContext = Documento
            Me.tbEstado.DataContext = Documento
            Me.btEnviar.DataContext = Documento
            Me.lgLocalizacion.DataContext = Documento.Trabajos
            Me.lgDatosIdentificativos.DataContext = Documento.Trabajos
            Me.teNRL.DataContext = Documento
            Me.teNED.DataContext = Documento
            Me.FechaCreacionDocumento.DataContext = Documento
            ' gcArqInter and gcFirmas both list ArqInter, while gcFirmas's DataContext is set to
            ' the member files collection.
            gcArqInter.ItemsSource = Documento.ArqInter
            Me.gcFirmas.ItemsSource = Documento.ArqInter
            gcPromotores.ItemsSource = Documento.Propiedades
            gcColaboradores.ItemsSource = Documento.Colaboradores
            Me.gcficheroscolegiados.ItemsSource = Documento.FicherosColegiados
            gcFicherosColegio.ItemsSource = Documento.FicherosColegio
            Me.gcFirmas.DataContext = Documento.FicherosColegiados

            ' Each entry pairs a member id with display text in the form "Apellidos, Nombre Nº
            ' Colegiado: N".
            Dim ListaColegiados = New List(Of Colegiado)
            ' With a SOLDEREL user, every member without a leaving date is offered; otherwise only
            ' the document's architects plus the current member's related members.
            If Not Comun.UsuarioSOLDEREL = "" Then
                Dim ColActuales = (From x In bd.Colegiados Where x.FechaBaja.HasValue = False Order By x.Apellidos, x.Nombre Select x).ToList
                For Each ColActual In ColActuales
                    Dim Col As New Colegiado
                    Col.id = ColActual.idColegiado
                    Col.Nombre = ColActual.Apellidos & ", " & ColActual.Nombre & " Nº Colegiado: " & ColActual.NumeroColegiado
                    ListaColegiados.Add(Col)
                Next
            Else
                For Each p In Documento.ArqInter
                    ' First throws if an architect's member row is missing.
                    Dim pf = (From x In bd.Colegiados Where x.idColegiado = p.idColegiado).First
                    Dim Col As New Colegiado
                    Col.id = pf.idColegiado
                    Col.Nombre = pf.Apellidos & ", " & pf.Nombre & " Nº Colegiado: " & pf.NumeroColegiado
                    ListaColegiados.Add(Col)
                Next
                ' Related members are matched by NIF. The inner Catch silently skips any one with
                ' no active member, since First throws there.
                For Each r In (From x In bd.colegiadosrelacionados Where x.idColegiadoPadre = Comun.idColegiado).ToList
                    Try
                        Dim tcol = (From x In bd.Colegiados Where x.NIF = r.NIFColegiadoHijo AndAlso x.FechaBaja.HasValue = False).First
                        ' The id check prevents duplicates, e.g. a related member who is already
                        ' an architect on the document is not added again.
                        If ListaColegiados.Where(Function(lcol) lcol.id = tcol.idColegiado).Count = 0 Then
                            Dim Col As New Colegiado
                            Col.id = tcol.idColegiado
                            Col.Nombre = tcol.Apellidos & ", " & tcol.Nombre & " Nº Colegiado: " & tcol.NumeroColegiado
                            ListaColegiados.Add(Col)
                        End If
                    Catch
                    End Try

                Next
            End If
            ' Sorting by display text orders the list by surname first.
            Me.cbColegiado.ItemsSource = ListaColegiados.OrderBy(Function(lc) lc.Nombre)
            If Documento.Trabajos.idGrupoTrabajo.HasValue Then
                Dim fases = (From f In bd.Fases Where f.GruposPermitidos IsNot Nothing AndAlso f.GruposPermitidos <> "" Select f).ToList
                For Each fase In fases
                    ' This is a substring test on the GruposPermitidos string, so a group code
                    ' that appears inside another code also matches. Phase code X maps to column
                    ' "PorcentajeX". When the work has no group, the column visibility is left
                    ' unchanged.
                    If fase.GruposPermitidos.Contains(Documento.Trabajos.GruposTrabajo.Codigo) Then
                        Me.gcArqInter.Columns("Porcentaje" & fase.CodigoFase).Visible = True
                    Else
                        Me.gcArqInter.Columns("Porcentaje" & fase.CodigoFase).Visible = False
                    End If
                Next
            End If
            Return Documento
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error en ObtieneDataContext")
            Return Documento
        End Try

    End Function


End Class
