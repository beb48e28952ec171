' Validates field edits in a document form and handles the form's document buttons. The apCL
' ValidarControl handler branches on the edited field's name. It cleans and checks an
' advance-payment reference, passes a manual directory on, or requires that each phase flagged on
' the chosen document type has a positive intervention percentage in some ArqInter row. A rule
' failure is thrown as TSException and turned into a critical validation error, while any other
' exception is rewrapped with the step reached. The remaining handlers open attached files, block
' deletion of sent or payment-referenced documents, warn about the urgent-visa surcharge and clear
' the non-sealable attachment.
Imports PKICOAS
Imports tsl5.Extensiones

Partial Public Class ucDocumento
    Inherits System.Windows.Controls.UserControl
    Implements tsWPF.IApCabLin

#Region " Validaciones "

    ''' <summary>
    ''' Produces its result through the ByRef arguments. On a rule failure it sets e.IsValid to
    ''' False and fills ErrorValidacion. When it corrects the typed text, it returns the new text in
    ''' ValorOriginalCambiado.
    ''' </summary>
    Private Sub apCL_ValidarControl(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ErrorValidacion As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
        ' Punto holds the last step reached, so the generic catch can say where it failed. For
        ' example, a missing document type gives "Validando campo Punto:9 ...".
        Dim Punto As Integer = 0
        Try
            Punto = 1
            ' The parent's propiedadests is read late-bound. When it yields Nothing, the field is
            ' not validated at all.
            Dim pts As tsWPF.PropiedadesTS = CType(sender.parent.propiedadests, tsWPF.PropiedadesTS)
            Punto = 2
            If pts IsNot Nothing Then
                Punto = 3
                Dim Documento As bdCOASVD.Documentos = apCL.DataContext
                Punto = 4
                ' The field name is lowercased, so the match does not depend on the casing of
                ' NombreCampo.
                Select Case pts.NombreCampo.ToLower
                    Case "referenciapagoanticipado"
                        ' Spaces are removed before any check, so "123 456-A1" becomes
                        ' "123456-A1". A value that is empty after removal is accepted without
                        ' further checks.
                        Dim ReferenciaCorregida As String = e.Value.ToString.Replace(" ", "")
                        If ReferenciaCorregida <> "" Then
                            If Not ReferenciaCorregida.Contains("-") Then Throw New TSException("Referencia de pago Inválida. El formato debe ser 6 dígitos numéricos, un guión y dos dígitos alfanuméricos.", "ERROR_COMUN", Nothing)
                            ' Cogemos la primera parte
                            Dim sCadena = ReferenciaCorregida.Split("-"c)(0)
                            ' The part before the first hyphen must be exactly six characters, and
                            ' the loop then requires each of them to be a decimal digit.
                            If sCadena.Length <> 6 Then Throw New TSException("Referencia de pago Inválida. El formato debe ser 6 dígitos numéricos, un guión y dos dígitos alfanuméricos.", "ERROR_COMUN", Nothing)
                            For i As Integer = 0 To 5
                                If Not "0123456789".Contains(sCadena.Substring(i, 1)) Then Throw New TSException("Referencia de pago Inválida. El formato debe ser 6 dígitos numéricos, un guión y dos dígitos alfanuméricos.", "ERROR_COMUN", Nothing)
                            Next
                            ' Cogemos la segunda parte
                            Dim sCadena2 = ReferenciaCorregida.Split("-"c)(1)
                            ' The part after the first hyphen must be two characters from 0-9 or
                            ' uppercase A-F. For example, "123456-a1" is rejected because
                            ' lowercase "a" is not in that set.
                            If sCadena2.Length <> 2 Then Throw New TSException("Referencia de pago Inválida. El formato debe ser 6 dígitos numéricos, un guión y dos dígitos alfanuméricos.", "ERROR_COMUN", Nothing)
                            For i As Integer = 0 To 1
                                If Not "0123456789ABCDEF".Contains(sCadena2.Substring(i, 1)) Then Throw New TSException("Referencia de pago Inválida. El formato debe ser 6 dígitos numéricos, un guión y dos dígitos alfanuméricos.", "ERROR_COMUN", Nothing)
                            Next
                            ' The cleaned value is written to the document and returned through
                            ' ValorOriginalCambiado only when removing spaces actually changed the
                            ' text. This lets the editor show the corrected form.
                            If ReferenciaCorregida <> e.Value.ToString Then
                                Documento.ReferenciaPagoAnticipado = ReferenciaCorregida
                                ValorOriginalCambiado = ReferenciaCorregida
                            End If
                        End If
                    Case "bedirectoriomanual"
                        Punto = 5
                        If e.Value IsNot Nothing Then
                            ' The directory value is handed on as text, and nothing is done when
                            ' the value is Nothing.
                            VerDirectorioManual(e.Value.ToString)
                        End If
                    Case "idtipodocumento"
                        Punto = 6
                        ' Phase checks run only when the document already has ArqInter rows. With
                        ' no rows, any document type is accepted.
                        If Documento.ArqInter.Any Then
                            Punto = 7
                            Dim idTipo As Integer? = CType(e.Value, Integer?)
                            Punto = 8
                            If idTipo.HasValue Then
                                Punto = 9
                                ' First throws when no type has this id. That error is caught by
                                ' the generic catch and reported with Punto 9.
                                Dim ifase = (From x In bd.TiposDocumentos Where x.idTipoDocumento = idTipo).First
                                Punto = 10
                                ' Each phase flag set on the type needs at least one intervention
                                ' row with a percentage above zero for that phase. The checks run
                                ' in order, so the first failing phase's message is the one shown.
                                If ifase.FaseCOOSS Then
                                    Punto = 11
                                    If Not Documento.ArqInter.Any(Function(x) x.PorcentajeCOOSS > 0) Then Throw New TSException("La comunicación de encargo no tiene definido ningún % de intervención para la fase COORDINADOR DE SS DURANTE LA EJECUCIÓN DE LA OBRA", "ERROR_COMUN", Nothing)
                                End If
                                Punto = 12
                                If ifase.FaseDIREEJEC Then If Not Documento.ArqInter.Any(Function(x) x.PorcentajeDIREEJEC > 0) Then Throw New TSException("La comunicación de encargo no tiene definido ningún % de intervención para la fase DIRECCION DE LA EJECUCIÓN (ART.13 LEY 38/1999)", Nothing, "ERROR_COMUN")
                                Punto = 13
                                If ifase.FaseDIREOBRA Then If Not Documento.ArqInter.Any(Function(x) x.PorcentajeDIREOBRA > 0) Then Throw New TSException("La comunicación de encargo no tiene definido ningún % de intervención para la fase DIRECCION DE OBRA", "ERROR_COMUN", Nothing)
                                Punto = 14
                                If ifase.FaseESSEBSS Then If Not Documento.ArqInter.Any(Function(x) x.PorcentajeESSEBSS > 0) Then Throw New TSException("La comunicación de encargo no tiene definido ningún % de intervención para la fase ESS ó EBSS", "ERROR_COMUN", Nothing)
                                Punto = 15
                                If ifase.FaseFUNICA Then If Not Documento.ArqInter.Any(Function(x) x.PorcentajeFUNICA > 0) Then Throw New TSException("La comunicación de encargo no tiene definido ningún % de intervención para la fase FASE UNICA", "ERROR_COMUN", Nothing)
                                Punto = 16
                                If ifase.FasePBASICO Then If Not Documento.ArqInter.Any(Function(x) x.PorcentajePBASICO > 0) Then Throw New TSException("La comunicación de encargo no tiene definido ningún % de intervención para la fase PROYECTO BÁSICO", "ERROR_COMUN", Nothing)
                                Punto = 17
                                If ifase.FasePEJECUCION Then If Not Documento.ArqInter.Any(Function(x) x.PorcentajePEJECUCION > 0) Then Throw New TSException("La comunicación de encargo no tiene definido ningún % de intervención para la fase PROYECTO EJECUCIÓN", "ERROR_COMUN", Nothing)
                                Punto = 18
                                If ifase.FasePROYECTO Then If Not Documento.ArqInter.Any(Function(x) x.PorcentajePROYECTO > 0) Then Throw New TSException("La comunicación de encargo no tiene definido ningún % de intervención para la fase PROYECTO", "ERROR_COMUN", Nothing)
                            End If
                        End If
                End Select
            End If
        Catch ex As TSException
            ' Turning the rule failure into a Critical ErrorValidacion lets the editor mark the
            ' field with the message instead of raising an exception.
            Dim Er As New tsWPF.ErrorValidacion(Nothing, sender, ex.Message, Nothing, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            e.IsValid = False
            ErrorValidacion = Er
        Catch ex As Exception
            ' Errors that are not rule failures propagate with the step number prefixed, and the
            ' original exception is kept as the inner exception.
            Throw New Exception("Validando campo Punto:" & Punto.ToString & " " & ex.Message, ex)
        End Try
    End Sub
#End Region

#Region " Documento externo "

    ''' <summary>
    ''' Opens the path held in beDocumentoExterno with its associated application. An empty or
    ''' nonexistent path shows an error naming the value instead.
    ''' </summary>
    Private Sub BiVerPDF_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If beDocumentoExterno.EditValue IsNot Nothing Then
            Dim Valor = beDocumentoExterno.EditValue.ToString
            If Valor <> "" AndAlso IO.File.Exists(Valor) Then
                Process.Start(Valor)
            Else
                DevExpress.Xpf.Core.DXMessageBox.Show("No existe el documento " & Valor, "Error")
            End If
        Else
            DevExpress.Xpf.Core.DXMessageBox.Show("No se ha asignado ningún documento externo", "Atención")
        End If
    End Sub

    ''' <summary>
    ''' Works like the external-document button but uses the non-sealable attachment editor.
    ''' </summary>
    Private Sub BiVerPDFNS_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If beDocumentoExternoAdjunto.EditValue IsNot Nothing Then
            Dim Valor = beDocumentoExternoAdjunto.EditValue.ToString
            If Valor <> "" AndAlso IO.File.Exists(Valor) Then
                Process.Start(Valor)
            Else
                DevExpress.Xpf.Core.DXMessageBox.Show("No existe el documento " & Valor, "Error")
            End If
        Else
            DevExpress.Xpf.Core.DXMessageBox.Show("No se ha asignado ningún documento externo no sellable", "Atención")
        End If
    End Sub

    ''' <summary>
    ''' Setting Cancelar to True stops the deletion. Each blocking case also shows its reason to the
    ''' user.
    ''' </summary>
    Private Sub apCL_AntesEliminar(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable) Handles apCL.AntesEliminar
        Cancelar = False
        Dim Documento As bdCOASVD.Documentos = apCL.DataContext
        If Documento IsNot Nothing Then
            ' Reloads the document by id through a new connection to the first database, so the
            ' checks use stored data rather than the entity being edited. First throws if the row
            ' no longer exists.
            Dim bdVD = bdCOASVD.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)
            Dim Doc = (From x In bdVD.Documentos Where x.idDocumento = Documento.idDocumento).First
            ' A linked colegiado file with a FechaEnvio means the document was already sent, so it
            ' cannot be deleted.
            If Doc.FicherosColegiados.Any(Function(y) y.FechaEnvio.HasValue) Then
                Cancelar = True
                DevExpress.Xpf.Core.DXMessageBox.Show("No se puede eliminar un documento ya enviado al SOLDEREL", "Atención")
            End If
            ' The payment-reference check runs only if the first check passed, so at most one
            ' message appears.
            If Not Cancelar AndAlso Doc.ReferenciaPagoAnticipado.NothingAVacio <> "" Then
                Cancelar = True
                DevExpress.Xpf.Core.DXMessageBox.Show("No se puede eliminar un trabajo con referencia de pago asignada. Quítela primero", "Atención")
            End If
        Else
            ' With no bound document there is nothing to delete. Cancelar stays False and only a
            ' notice is shown.
            DevExpress.Xpf.Core.DXMessageBox.Show("El documento ya fue eliminado", "Atención")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Shows the urgent-visa surcharge notice when the box is checked, without changing any value.
    ''' </summary>
    Private Sub CheckEdit_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        DevExpress.Xpf.Core.DXMessageBox.Show("La solicitud de visado urgente de un documento profesional conlleva un aumento del precio del servicio de visado ordinario, incrementándose en un 10 %, con un mínimo de 20 euros más el IVA correspondiente.", "Atención")
    End Sub

    ''' <summary>
    ''' Clears the attachment editor and the DocumentoGeneradoExternamenteAdjunto flag together so
    ''' they stay consistent. This expects a document bound as DataContext.
    ''' </summary>
    Private Sub BiCancelardocns_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Documento As bdCOASVD.Documentos = apCL.DataContext
        beDocumentoExternoAdjunto.EditValue = Nothing
        Documento.DocumentoGeneradoExternamenteAdjunto = False
    End Sub
End Class
