' Checks the Documentos record bound to apCL before it is saved and, if it passes, fills in fields
' derived from it. The AntesGuardar handler runs checks on societies, the interterritorial flag,
' the work group, cost and phase percentages, collaborator data and the phases needed by other
' unsent documents of the same work, numbering each failure into MensajesError and cancelling the
' save. The row predicates read idTIntervencion and idTIntervencionCO, which the handler sets just
' before using them. With no failures it writes intervention texts and codes per architect and the
' work's phase summary, and it may reset the signature state of the latest file.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.Grid
Imports tsl5.Extensiones
Imports tsl5.Extensiones.DynamicQueryable
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports DevExpress.XtraRichEdit
Imports tsUtilsPDF
Imports TSpdf.pdfa
Imports System.Text.Json

Imports bdCOASVD
Imports bdCOASVD.Utilidades

Partial Public Class ucComEncargo
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Results go back through the ByRef parameters: Cancelar set to True stops the save, and
    ''' MensajesError receives the messages keyed "1", "2", ... in the order they are found. Every
    ''' check that adds a message leads to a cancelled save, either directly or through the final nM
    ''' test.
    ''' </summary>
    Private Sub apCL_AntesGuardar(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable) Handles apCL.AntesGuardar

        ' Any exception in the checks or derivations ends in the Catch at the bottom, which
        ' cancels the save and shows the message. Examples are a First with no match or a missing
        ' Porcentaje property.
        Try

            With apCL
                Dim doc As Documentos = .DataContext
                ' Resolves each row's society from the NIF typed into NIFSdadTmp; a blank or
                ' Nothing NIF clears both society ids.
                For Each ai In doc.ArqInter
                    If ai.NIFSdadTmp.NothingAVacio.Trim = "" Then
                        ai.idSdad = Nothing
                        ai.idSociedad = Nothing
                    Else
                        ' First throws if no society has that NIF, and the outer Catch then
                        ' cancels the save.
                        ai.idSdad = bd.Sociedades.First(Function(x) x.NIF = ai.NIFSdadTmp).idSociedad 'Esto se puede hacer asi porque un Proyectista solo puede pertenecer a UNA Sociedad
                    End If
                Next

                ' nM counts messages. The Hashtable is created on the first message, so a table
                ' passed in by the caller is replaced rather than extended, and it stays as passed
                ' when nothing fails.
                Dim nM As Integer = 0
                ' bdE is a separate context opened here and disposed at End Using; it is used only
                ' to read the stored work group below.
                Using bdE As COASVDEntities = bdCOASVD.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)

                    ' This must run before the two Any calls, because PRyTIntervencion and
                    ' noPRyTIntervencion compare against this field. First throws if the TI.TRYOTD
                    ' code is absent.
                    idTIntervencion = bd.Enumeraciones.First(Function(x) x.Codigo = "TI.TRYOTD").idEnumeracion
                    ' The two checks mirror each other: TI.TRYOTD rows need a society NIF, and all
                    ' other rows must leave it blank.
                    If doc.ArqInter.Any(AddressOf PRyTIntervencion) Then
                        If nM = 0 Then MensajesError = New Hashtable
                        nM += 1
                        MensajesError.Add(nM.ToString, "Si interviene como Técnico Redactor o Técnico Director debe especificar la Sociedad Proyectista para la que trabaja")
                        Cancelar = True
                    End If

                    If doc.ArqInter.Any(AddressOf noPRyTIntervencion) Then
                        If nM = 0 Then MensajesError = New Hashtable
                        nM += 1
                        MensajesError.Add(nM.ToString, "Rellene el campo de 'Sociedad Proyectista' sólo cuando se intervenga como 'Técnico Redactor o Director'")
                        Cancelar = True
                    End If

                    ' Flags the interterritorial option when the work's postal code is blank or
                    ' starts with "41": "41010" triggers the message and "29001" does not.
                    ' NothingAVacio makes a Nothing code count as blank, and OrElse then skips
                    ' StartsWith, so it is not called on Nothing.
                    If doc.Trabajos.ServicioInterterritorial And (doc.Trabajos.CodigoPostal.NothingAVacio = "" OrElse doc.Trabajos.CodigoPostal.StartsWith("41")) Then
                        If nM = 0 Then MensajesError = New Hashtable
                        nM += 1
                        MensajesError.Add(nM.ToString, "Marque 'Tramitar el visado de los documentos por el Procedimiento de Cooperación Intercolegial' solo para trabajos fuera de la provincia de Sevilla")
                        Cancelar = True
                    End If


                    ' Compares the group on the in-memory work with the one read through bdE. On a
                    ' mismatch the handler leaves at once, so the later checks and all derivations
                    ' are skipped and only the messages gathered so far are returned.
                    If doc.Trabajos.idGrupoTrabajo <> bdE.Trabajos.First(Function(x) x.idTrabajo = doc.idTrabajo).idGrupoTrabajo Then
                        If nM = 0 Then MensajesError = New Hashtable
                        nM += 1
                        MensajesError.Add(nM.ToString, "El grupo de trabajo ha cambiado. No se puede almacenar este documento")
                        Cancelar = True
                        Exit Sub
                    End If
                End Using

                Dim SumaCoste As Double = 0

                ' Cost shares must total exactly 100, e.g. 70 and 30. This check and those after
                ' it add messages without setting Cancelar; the nM test at the end sets it.
                If doc.CosteArquitecto + doc.CostePromotor <> 100 Then
                    If nM = 0 Then MensajesError = New Hashtable
                    nM += 1
                    MensajesError.Add(nM.ToString, "La suma de los % de costes de visado de promotor y arquitectos debe sumar 100")
                End If

                Dim ColsPorcentaje As IEnumerable(Of GridColumn)
                With Me.gcArqInter
                    ' The visible grid columns whose field name starts with "Porcentaje" define
                    ' the phases in play. This is a deferred query, so it is evaluated again, with
                    ' the current visibility, each time it is enumerated below.
                    ColsPorcentaje = .Columns.Where(Function(c) c.FieldName.StartsWith("Porcentaje") And c.Visible)
                    For Each col As GridColumn In ColsPorcentaje
                        ' Suma totals the named property over all rows through the dynamic query
                        ' extension. A phase total must be 0 (nobody takes part) or 100: 60 and 30
                        ' on one phase give 90 and add a message, once per failing column.
                        Dim suma As Double = CDbl(doc.ArqInter.AsQueryable.Suma(col.FieldName))
                        SumaCoste += suma
                        If suma <> 0 And suma <> 100 Then
                            If nM = 0 Then MensajesError = New Hashtable
                            nM += 1
                            MensajesError.Add(nM.ToString, "La suma de los porcentajes de las fases en las que se participa debe ser 100")
                        End If
                    Next
                End With

                ' An empty list gives one message and skips both the per-architect check and the
                ' check for the logged-in architect.
                If doc.ArqInter.Count = 0 Then
                    If nM = 0 Then MensajesError = New Hashtable
                    nM += 1
                    MensajesError.Add(nM.ToString, "No hay definido ningún Arquitecto interviniente.")
                Else
                    For Each ArqI In doc.ArqInter
                        Dim Porc As Double = 0
                        For Each col As GridColumn In ColsPorcentaje
                            ' Each visible phase percentage is read by reflection using the
                            ' column's field name, so every such column needs a matching property
                            ' on the row. An architect whose visible phases sum to 0 gets a
                            ' message naming them.
                            Dim propArq As PropertyInfo = ArqI.GetType.GetProperty(col.FieldName)
                            Porc += propArq.GetValue(ArqI, Nothing)
                        Next
                        If Porc = 0 Then
                            If nM = 0 Then MensajesError = New Hashtable
                            nM += 1
                            MensajesError.Add(nM.ToString, "El arquitecto " & ArqI.Colegiados.Apellidos & ", " & ArqI.Colegiados.Nombre & " no participa en ninguna fase")
                        End If
                    Next
                    ' The architect identified by Comun.NIFColegiado must be among the rows. The
                    ' name for the message is loaded from bd by Comun.idColegiado.
                    If Not doc.ArqInter.Any(Function(x) x.Colegiados.NIF = Comun.NIFColegiado) Then
                        If nM = 0 Then MensajesError = New Hashtable
                        nM += 1
                        Dim c As Colegiados = bd.Colegiados.Where(Function(x) x.idColegiado = Comun.idColegiado).First
                        MensajesError.Add(nM.ToString, "Es obligatorio que el arquitecto " & c.Apellidos & ", " & c.Nombre & " participe en alguna fase")
                    End If
                End If

                If doc.Propiedades.Count = 0 Then
                    If nM = 0 Then MensajesError = New Hashtable
                    nM += 1
                    MensajesError.Add(nM.ToString, "No hay definida ningún Promotor.")
                Else
                    ' Promoter participations must total exactly 100, e.g. 50 + 50.
                    If doc.Propiedades.Sum(Function(x) x.Participacion) <> 100 Then
                        If nM = 0 Then MensajesError = New Hashtable
                        nM += 1
                        MensajesError.Add(nM.ToString, "La suma del porcentaje de participación de los promotores debe ser 100")
                    End If
                End If

                ' FUNICA participation and the Otras Fases description go together. If anyone has
                ' FUNICA above 0, either idOtrasFases or DescripcionFaseUnica must be set; if
                ' nobody does, both must be empty. With VB string comparison, a Nothing
                ' description equals "".
                If doc.ArqInter.Sum(Function(x) x.PorcentajeFUNICA) > 0 Then
                    If doc.idOtrasFases Is Nothing And doc.DescripcionFaseUnica = "" Then
                        If nM = 0 Then MensajesError = New Hashtable
                        nM += 1
                        MensajesError.Add(nM.ToString, "Se debe rellenar la descripción de Otras Fases")
                    End If
                Else
                    If doc.idOtrasFases IsNot Nothing OrElse doc.DescripcionFaseUnica <> "" Then
                        If nM = 0 Then MensajesError = New Hashtable
                        nM += 1
                        MensajesError.Add(nM.ToString, "Se ha rellenado la descripción de Otras Fases, pero sin especificar el % de participación de ningún Arquitecto")
                    End If
                End If

                ' This must run before esColaborador is used in the Where below, since that
                ' predicate compares against this field.
                idTIntervencionCO = bd.Enumeraciones.Where(Function(en) en.Codigo = "TI.CO").First.idEnumeracion 'COLABORADOR
                ' A row without a type gives one message and skips both the collaborator checks
                ' and the pending-document checks in the Else branch.
                If doc.ArqInter.Any(Function(x) x.idTipoIntervencion Is Nothing) Then
                    If nM = 0 Then MensajesError = New Hashtable
                    nM += 1
                    MensajesError.Add(nM.ToString, "El tipo de intervención es obligatorio")
                Else
                    ' With at least one collaborator, each of the three Proyectista/Director
                    ' fields is required; with none, each must be blank. Each field that breaks
                    ' the rule adds its own message.
                    If doc.ArqInter.Where(AddressOf esColaborador).Count > 0 Then    'Al menos uno es colaborador
                        If doc.NombreProyectistaYODirector.NothingAVacio = "" Then
                            If nM = 0 Then MensajesError = New Hashtable
                            nM += 1
                            MensajesError.Add(nM.ToString, "Si se participa como colaborador se debe rellenar el nombre del Proyectista/Director con el que se produce la colaboración")
                        End If
                        If doc.TitulacionProyectistaYODirector.NothingAVacio = "" Then
                            If nM = 0 Then MensajesError = New Hashtable
                            nM += 1
                            MensajesError.Add(nM.ToString, "Si se participa como colaborador se debe rellenar la titulación del Proyectista/Director con el que se produce la colaboración")
                        End If
                        If doc.DescripcionTrabajoProyectistaYODirector.NothingAVacio = "" Then
                            If nM = 0 Then MensajesError = New Hashtable
                            nM += 1
                            MensajesError.Add(nM.ToString, "Si se participa como colaborador se debe rellenar la descripción del trabajo del Proyectista/Director con el que se produce la colaboración")
                        End If
                    Else
                        If doc.NombreProyectistaYODirector.NothingAVacio <> "" Then
                            If nM = 0 Then MensajesError = New Hashtable
                            nM += 1
                            MensajesError.Add(nM.ToString, "se ha rellenado el nombre del Proyectista/Director con el que se produce la colaboración y no se ha especificado ningún arquitecto que participe como colaborador")
                        End If
                        If doc.TitulacionProyectistaYODirector.NothingAVacio <> "" Then
                            If nM = 0 Then MensajesError = New Hashtable
                            nM += 1
                            MensajesError.Add(nM.ToString, "se ha rellenado la titulación del Proyectista/Director con el que se produce la colaboración y no se ha especificado ningún arquitecto que participe como colaborador")
                        End If
                        If doc.DescripcionTrabajoProyectistaYODirector.NothingAVacio <> "" Then
                            If nM = 0 Then MensajesError = New Hashtable
                            nM += 1
                            MensajesError.Add(nM.ToString, "se ha rellenado la descripción del trabajo del Proyectista/Director con el que se produce la colaboración y no se ha especificado ningún arquitecto que participe como colaborador")
                        End If
                    End If

                    ' Selects other documents of the same work that have a type, whose type code
                    ' is not "comun.encargo prof." in any letter case, and none of whose files has
                    ' a FechaEnvio.
                    Dim Docs = doc.Trabajos.Documentos.Where(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.TiposDocumentos.Codigo.ToLower <> "comun.encargo prof." And x.FicherosColegiados.Any(Function(y) y.FechaEnvio IsNot Nothing) = False).ToList
                    Dim FaseCOOSS, FaseDIREEJEC, FaseDIREOBRA, FaseESSEBSS, FaseFUNICA, FasePBASICO, FasePEJECUCION, FasePROYECTO As Boolean
                    ' Documents with idEstado 1, 10 or 11 are left out of the phase check.
                    For Each dc In Docs.Where(Function(x) x.idEstado <> 10 And x.idEstado <> 11 And x.idEstado <> 1)
                        ' For each document, every phase its type requires must have at least one
                        ' architect above 0. The first missing phase throws, and the Catch turns
                        ' it into a message and moves on to the next document. The remaining
                        ' phases of that document are not checked in that pass.
                        Try
                            ' First throws when the type is absent; the Catch also collects that
                            ' message.
                            Dim Td = bd.TiposDocumentos.First(Function(x) x.idTipoDocumento = dc.idTipoDocumento)
                            ' Each Fase flag is set just before its throw, so a phase is reported
                            ' once even when several documents require it. For example, two
                            ' documents that both need COOSS, with no COOSS percentage, give a
                            ' single message.
                            If Td.FaseCOOSS And FaseCOOSS = False Then 'Al menos uno (imagina una comunicación de un estudio basico y ejecucion donde solo el redactor participa en el basico) debe participar con % en la fase 
                                If Not doc.ArqInter.Any(Function(x) x.PorcentajeCOOSS > 0) Then
                                    FaseCOOSS = True
                                    Throw New Exception("La comunicación de encargo no tiene definido ningún % de intervención para la fase COORDINADOR DE SS DURANTE LA EJECUCIÓN DE LA OBRA")
                                End If
                            End If
                            If Td.FaseDIREEJEC And FaseDIREEJEC = False Then 'Al menos uno (imagina una comunicación de un estudio basico y ejecucion donde solo el redactor participa en el basico) debe participar con % en la fase 
                                If Not doc.ArqInter.Any(Function(x) x.PorcentajeDIREEJEC > 0) Then
                                    FaseDIREEJEC = True
                                    Throw New Exception("La comunicación de encargo no tiene definido ningún % de intervención para la fase DIRECCION DE LA EJECUCIÓN (ART.13 LEY 38/1999)")
                                End If
                            End If
                            If Td.FaseDIREOBRA And FaseDIREOBRA = False Then 'Al menos uno (imagina una comunicación de un estudio basico y ejecucion donde solo el redactor participa en el basico) debe participar con % en la fase 
                                If Not doc.ArqInter.Any(Function(x) x.PorcentajeDIREOBRA > 0) Then
                                    FaseDIREOBRA = True
                                    Throw New Exception("La comunicación de encargo no tiene definido ningún % de intervención para la fase DIRECCION DE OBRA")
                                End If
                            End If
                            If Td.FaseESSEBSS And FaseESSEBSS = False Then 'Al menos uno (imagina una comunicación de un estudio basico y ejecucion donde solo el redactor participa en el basico) debe participar con % en la fase 
                                If Not doc.ArqInter.Any(Function(x) x.PorcentajeESSEBSS > 0) Then
                                    FaseESSEBSS = True
                                    Throw New Exception("La comunicación de encargo no tiene definido ningún % de intervención para la fase ESS ó EBSS")
                                End If
                            End If
                            If Td.FaseFUNICA And FaseFUNICA = False Then 'Al menos uno (imagina una comunicación de un estudio basico y ejecucion donde solo el redactor participa en el basico) debe participar con % en la fase 
                                If Not doc.ArqInter.Any(Function(x) x.PorcentajeFUNICA > 0) Then
                                    FaseFUNICA = True
                                    Throw New Exception("La comunicación de encargo no tiene definido ningún % de intervención para la fase FASE UNICA")
                                End If
                            End If
                            If Td.FasePBASICO And FasePBASICO = False Then 'Al menos uno (imagina una comunicación de un estudio basico y ejecucion donde solo el redactor participa en el basico) debe participar con % en la fase 
                                If Not doc.ArqInter.Any(Function(x) x.PorcentajePBASICO > 0) Then
                                    FasePBASICO = True
                                    Throw New Exception("La comunicación de encargo no tiene definido ningún % de intervención para la fase PROYECTO BÁSICO")
                                End If
                            End If
                            If Td.FasePEJECUCION And FasePEJECUCION = False Then 'Al menos uno (imagina una comunicación de un estudio basico y ejecucion donde solo el redactor participa en el basico) debe participar con % en la fase 
                                If Not doc.ArqInter.Any(Function(x) x.PorcentajePEJECUCION > 0) Then
                                    FasePEJECUCION = True
                                    Throw New Exception("La comunicación de encargo no tiene definido ningún % de intervención para la fase PROYECTO EJECUCIÓN")
                                End If
                            End If
                            If Td.FasePROYECTO And FasePROYECTO = False Then 'Al menos uno (imagina una comunicación de un estudio basico y ejecucion donde solo el redactor participa en el basico) debe participar con % en la fase 
                                If Not doc.ArqInter.Any(Function(x) x.PorcentajePROYECTO > 0) Then
                                    FasePROYECTO = True
                                    Throw New Exception("La comunicación de encargo no tiene definido ningún % de intervención para la fase PROYECTO")
                                End If
                            End If
                        Catch ex As Exception
                            ' Each exception from one document, whether thrown above or raised by
                            ' the lookup, becomes one numbered message.
                            If nM = 0 Then MensajesError = New Hashtable
                            nM += 1
                            MensajesError.Add(nM.ToString, ex.Message)
                        End Try
                    Next
                End If

                ' Derived fields are written only when no message was added; otherwise the Else
                ' cancels.
                If nM = 0 Then
                    Dim porcInt As Integer
                    Dim SumaFasesOK As Boolean = True
                    ' Selects phases with a non-empty GruposPermitidos, in Orden order. A phase's
                    ' position in this list is the digit used for PorcBE and sets its place in the
                    ' phase summary. Each CodigoFase must match a Porcentaje property on ArqInter
                    ' for the reflection below.
                    Dim TotFases As List(Of Fases) = (From f In bd.Fases
                                                      Where f.GruposPermitidos IsNot Nothing AndAlso f.GruposPermitidos <> ""
                                                      Select f
                                                      Order By f.Orden).ToList

                    ' *** Se determina que todos los arquitectos intervienen con el mismo porcentaje ***
                    Dim Porc1 As Double
                    Dim PorcBE As Double
                    Dim arq As ArqInter
                    Dim PorcAnterior As Double

                    Dim sFSe As String = "" ' *** Composición del campo DescripcionFases que es la concatenación de las descripciones abreviadas de las fases del encargo ***

                    ' SumaFasesOK ends True only if every architect has the same percentage in
                    ' every phase they take part in, and all architects take part in the same set
                    ' of phases. The loop stops at the first difference.
                    For Each arq In doc.ArqInter
                        Porc1 = 0
                        PorcBE = 0
                        porcInt = 0
                        For Each Fase In TotFases
                            ' A phase counts when its percentage is above 0, and its abbreviated
                            ' description is added once to sFSe. Both sides are wrapped in commas:
                            ' with sFSe = ", XY" and a new phase "X", the test looks for ", X," in
                            ' ", , XY," and finds nothing, so "X" is still added.
                            If Double.Parse(arq.GetType.GetProperty("Porcentaje" & Fase.CodigoFase).GetValue(arq, Nothing).ToString) > 0 Then
                                If Not (", " & sFSe & ",").Contains(", " & Fase.DescripcionAbreviada & ",") Then
                                    sFSe &= ", " & Fase.DescripcionAbreviada
                                End If
                                ' Porc1 holds the architect's first non-zero percentage. Any later
                                ' non-zero phase with a different value clears SumaFasesOK, e.g.
                                ' 50 on one phase and 40 on another.
                                If Porc1 = 0 Then
                                    Porc1 = Double.Parse(arq.GetType.GetProperty("Porcentaje" & Fase.CodigoFase).GetValue(arq, Nothing).ToString.Replace(",", "."))
                                Else
                                    If Porc1 <> Double.Parse(arq.GetType.GetProperty("Porcentaje" & Fase.CodigoFase).GetValue(arq, Nothing).ToString.Replace(",", ".")) Then
                                        SumaFasesOK = False
                                        Exit For
                                    End If
                                End If
                                ' PorcBE marks the phases taken part in as decimal digits by
                                ' position: phases at positions 0 and 2 give 1 + 100 = 101. Equal
                                ' PorcBE values between architects mean the same set of phases.
                                PorcBE = PorcBE + Math.Pow(10, porcInt)
                            End If
                            porcInt += 1
                        Next
                        If SumaFasesOK = False Then Exit For
                        ' The first non-zero PorcBE becomes the reference, and any architect with
                        ' a different set stops the loop with SumaFasesOK False.
                        If PorcAnterior = 0 Then
                            PorcAnterior = PorcBE
                        Else
                            If PorcAnterior <> PorcBE Then
                                SumaFasesOK = False
                                Exit For
                            End If
                        End If
                    Next

                    Dim sTipoInterv As String = ""
                    Dim yaBEB As Boolean
                    Dim SumaP As Double

                    ' Builds each architect's PorcentajeIntervencion text, such as
                    ' "+%BE=50+%DO=50", with phases in TotFases order and decimal commas turned
                    ' into points.
                    For Each arq In doc.ArqInter
                        sTipoInterv = ""
                        SumaP = 0
                        Try
                            ' When PBASICO and PEJECUCION are equal and above 0, they are written
                            ' once as "%BE=", and yaBEB makes the phase loop below skip both.
                            If arq.PorcentajePEJECUCION > 0 And arq.PorcentajePBASICO = arq.PorcentajePEJECUCION Then 'Tiene participacion en el BE y sin porcentaje específico en el PE
                                sTipoInterv = "+%BE=" & arq.PorcentajePEJECUCION.ToString.Replace(",", ".")
                                yaBEB = True
                            Else
                                yaBEB = False
                            End If
                        Catch ex As Exception

                        End Try
                        For Each Fase In TotFases
                            If Double.Parse(arq.GetType.GetProperty("Porcentaje" & Fase.CodigoFase).GetValue(arq, Nothing).ToString) > 0 Then
                                If Not ((Fase.CodigoFase = "PEJECUCION" Or Fase.CodigoFase = "PBASICO") And yaBEB = True) Then
                                    sTipoInterv &= "+%" & Fase.Abreviatura & "=" & arq.GetType.GetProperty("Porcentaje" & Fase.CodigoFase).GetValue(arq, Nothing).ToString.Replace(",", ".")
                                End If
                                SumaP += Double.Parse(arq.GetType.GetProperty("Porcentaje" & Fase.CodigoFase).GetValue(arq, Nothing).ToString.Replace(",", "."))
                            End If
                        Next
                        ' Substring(1) drops the leading "+". When SumaFasesOK holds, only the
                        ' first value is kept: "%BE=50+%DO=50" splits on "=" to "50+%DO", then on
                        ' "+" to "50". An architect with no phase above 0 keeps their previous
                        ' PorcentajeIntervencion.
                        If sTipoInterv.Length > 0 Then
                            sTipoInterv = sTipoInterv.Substring(1)
                            If SumaFasesOK Then
                                sTipoInterv = sTipoInterv.Split("=")(1).Split("+")(0)
                            End If
                            arq.PorcentajeIntervencion = sTipoInterv.Acortar(30) ' *** Para FIXANUEVO.encargos
                        End If
                    Next

                    ' nM is 0 in this branch, so this leaves Cancelar False and the save goes
                    ' ahead.
                    Cancelar = nM > 0
                    ' Substring(2) removes the leading ", ". If no architect has any phase above
                    ' 0, sFSe is empty and Substring throws, and the outer Catch turns that into a
                    ' cancelled save.
                    doc.Trabajos.DescripcionFases = sFSe.Substring(2).Acortar(60)

                    ' TipoIntervencionHP is derived from the row's intervention code and from
                    ' which percentages are above 0. Project phases (PBASICO, PEJECUCION or
                    ' PROYECTO) are tested first, then DIREOBRA, then ESSEBSS with or without
                    ' COOSS, then COOSS alone, then FUNICA. Codes not listed here leave the field
                    ' unchanged.
                    For Each a As ArqInter In doc.ArqInter
                        Select Case a.Enumeraciones.Codigo
                            Case "TI.CO" ' *** COLABORADOR ***
                                a.TipoIntervencionHP = ""
                            Case "TI.DE" ' *** DELEGADO ***
                                a.TipoIntervencionHP = "DE"
                            Case "TI.PRYODIR" 'TECNICO PROYECTISTA Y DIRECTOR 
                                ' Examples: PEJECUCION 50 with DIREOBRA 50 gives "PD", PEJECUCION
                                ' alone gives "PR", and only ESSEBSS with COOSS gives "ACS".
                                If a.PorcentajePBASICO > 0 Or a.PorcentajePEJECUCION > 0 Or a.PorcentajePROYECTO > 0 Then
                                    If a.PorcentajeDIREOBRA > 0 Then
                                        a.TipoIntervencionHP = "PD"
                                    Else
                                        a.TipoIntervencionHP = "PR"
                                    End If
                                Else
                                    If a.PorcentajeDIREOBRA > 0 Then
                                        a.TipoIntervencionHP = "DO"
                                    Else
                                        If a.PorcentajeESSEBSS > 0 Then
                                            If a.PorcentajeCOOSS > 0 Then
                                                a.TipoIntervencionHP = "ACS"
                                            Else
                                                a.TipoIntervencionHP = "ASS"
                                            End If
                                        Else
                                            If a.PorcentajeCOOSS > 0 Then
                                                a.TipoIntervencionHP = "CS"
                                            Else
                                                If a.PorcentajeFUNICA > 0 Then
                                                    a.TipoIntervencionHP = "UN"
                                                Else
                                                    a.TipoIntervencionHP = "" ' *** Si no participa en ninguna fase no se pone su cargo. Se pondrá más adelante con el mensaje de que ha de participar en al menos una fase
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Case "TI.TRYOTD"
                                ' Follows the same order as the TI.PRYODIR case with its own
                                ' codes, except that DIREOBRA without a project phase gives an
                                ' empty code. For example, PBASICO 100 with DIREOBRA 100 gives
                                ' "TX", and COOSS alone gives "TC".
                                If a.PorcentajePBASICO > 0 Or a.PorcentajePEJECUCION > 0 Or a.PorcentajePROYECTO > 0 Then
                                    If a.PorcentajeDIREOBRA > 0 Then
                                        a.TipoIntervencionHP = "TX"
                                    Else
                                        a.TipoIntervencionHP = "TR"
                                    End If
                                Else
                                    If a.PorcentajeDIREOBRA > 0 Then
                                        a.TipoIntervencionHP = ""
                                    Else
                                        If a.PorcentajeESSEBSS > 0 Then
                                            If a.PorcentajeCOOSS > 0 Then
                                                a.TipoIntervencionHP = "TS"
                                            Else
                                                a.TipoIntervencionHP = "TE"
                                            End If
                                        Else
                                            If a.PorcentajeCOOSS > 0 Then
                                                a.TipoIntervencionHP = "TC"
                                            Else
                                                If a.PorcentajeFUNICA > 0 Then
                                                    a.TipoIntervencionHP = "UN"
                                                Else
                                                    a.TipoIntervencionHP = "" ' *** Si no participa en ninguna fase no se pone su cargo. Se pondrá más adelante con el mensaje de que ha de participar en al menos una fase
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                        End Select
                    Next

                    ' The file with the highest NumeroFichero is the one checked; with no files,
                    ' nothing is reset.
                    Dim FicheroEncargo As FicherosColegiados = (From f In doc.FicherosColegiados Order By f.NumeroFichero Descending).FirstOrDefault
                    If FicheroEncargo Is Nothing = False Then
                        Dim Enc As String = ""
                        ' Both sides become NIF strings, sorted the same way and joined with "|",
                        ' so order does not matter. Intervenients B and A give "A|B|"; if only A
                        ' has signed, "A|" differs and the signatures are reset. A repeated NIF on
                        ' one side also makes them differ.
                        For Each a As ArqInter In (From a1 In doc.ArqInter Order By a1.Colegiados.NIF)
                            Enc = Enc & a.Colegiados.NIF & "|"
                        Next
                        Dim Firm As String = ""
                        For Each f As Firmantes In (From f1 In FicheroEncargo.Firmantes Order By f1.Colegiados.NIF)
                            Firm = Firm & f.Colegiados.NIF & "|"
                        Next
                        If Enc <> Firm Then
                            'Se reinicia el estado a pendiente de firma
                            FicheroEncargo.idEstado = 47
                            ' Both hashes and every HaFirmado flag are cleared together with
                            ' moving the file back to state 47.
                            FicheroEncargo.HashFichBase1 = ""
                            FicheroEncargo.HashFichBase2 = ""
                            For Each fir In FicheroEncargo.Firmantes
                                fir.HaFirmado = False
                            Next
                        End If
                    End If
                Else
                    ' Any collected message cancels here, including those from checks that did not
                    ' set Cancelar themselves.
                    Cancelar = True
                End If

            End With


        Catch ex As Exception
            ' An unexpected error cancels the save, is passed to Comun.ErrorNoControladoApCL with
            ' apCL, and is shown to the user; MensajesError keeps whatever it held by then.
            Cancelar = True
            Comun.ErrorNoControladoApCL(apCL, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ' Intervention type ids read by apCL_AntesGuardar for the three row tests below.
    Private idTIntervencion, idTIntervencionCO As Integer

    ''' <summary>Technical writer or director (TI.TRYOTD) without the society he works for.</summary>
    Private Function PRyTIntervencion(a As ArqInter) As Boolean
        ' idTIntervencion must already hold the TI.TRYOTD id. Equals on a Nullable without a value
        ' returns False, so rows with no type never match.
        Return a.idTipoIntervencion.Equals(idTIntervencion) AndAlso a.NIFSdadTmp.NothingAVacio = ""
    End Function

    ''' <summary>A society given for another intervention type.</summary>
    Private Function noPRyTIntervencion(a As ArqInter) As Boolean
        ' Rows with no type count as another type here, because Equals returns False for a
        ' Nullable without a value; a society NIF on such a row therefore triggers the message.
        Return Not a.idTipoIntervencion.Equals(idTIntervencion) AndAlso a.NIFSdadTmp.NothingAVacio <> ""
    End Function

    ''' <summary>
    ''' Compares the row's type with idTIntervencionCO, which the handler sets from the TI.CO code
    ''' just before the collaborator check; rows with no type do not match.
    ''' </summary>
    Private Function esColaborador(a As ArqInter) As Boolean
        Return a.idTipoIntervencion.Equals(idTIntervencionCO)
    End Function

End Class
