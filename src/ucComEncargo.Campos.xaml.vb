' Handles the field-level behaviour of the commission editor. Edits arrive first through
' apCL.ValidarControl, which checks or derives values on the Documentos in apCL's data context and
' its Trabajos. After a value is accepted, apCL.CampoActualizado refreshes the town and province
' editors and clears dependent data. Validation resolves a postal code to a Municipios record,
' asking the user through a dialog when the code is unknown or ambiguous. Errors tagged
' ERROR_SIMPLE become message boxes that reject the input, and any other failure goes to
' Comun.ErrorNoControladoApCL together with the step marker p.
Imports System.Data.Objects.SqlClient
Imports System.IO
Imports System.Windows
Imports System.Windows.Data
Imports bdCOASVD
Imports PKICOAS
Imports tsl5.Extensiones
Imports tsWPF

Partial Public Class ucComEncargo
    Inherits System.Windows.Controls.UserControl
    Implements tsWPF.IApCabLin

    ''' <summary>
    ''' Validar
    ''' </summary>
    Private Sub ucComEncargo_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
        ' p records the step reached, so an unexpected error message ends in " Punto: n"; 1 means
        ' before the field switch, 9 the municipality case and 10 the interterritorial-service
        ' case.
        Dim p As Integer = 0
        Try

            p = 1
            ' The field name is taken, late-bound, from the PropiedadesTS of the editor's parent
            ' layout item; without it, or without a data context, the value passes unchecked.
            Dim pr As tsWPF.PropiedadesTS = sender.parent.propiedadests
            If Not (pr Is Nothing OrElse apCL.DataContext Is Nothing) Then

                Dim d As Documentos = apCL.DataContext
                Dim t As Trabajos = d.Trabajos

                Select Case pr.NombreCampo.ToLower
                    Case "costearquitecto"
                        If Not e.Value Is Nothing Then
                            ' Percentages must lie in 0 to 100 inclusive, so 100 passes and 100.5
                            ' throws; a non-numeric value makes CDbl throw, which lands in the
                            ' general handler.
                            If CDbl(e.Value) > 100 Or CDbl(e.Value) < 0 Then
                                Throw New TSException("Coste arquitecto incorrecto", "ERROR_SIMPLE.COSTEARQUITECTO")
                            End If
                        End If
                    Case "costepromotor"
                        If Not e.Value Is Nothing Then
                            If CDbl(e.Value) > 100 Or CDbl(e.Value) < 0 Then
                                Throw New TSException("Coste promotor incorrecto", "ERROR_SIMPLE.COSTEPROMOTOR")
                            End If
                        End If
                    Case "codigopostal"
                        ' An empty postal code skips every check here; CampoActualizado then
                        ' clears the municipality.
                        If Not e.Value Is Nothing AndAlso e.Value.ToString <> "" Then
                            Dim cp As String = e.Value.ToString
                            ' The code must have exactly five characters, and its first two must
                            ' be a known province code, e.g. "41013" gives "41".
                            If cp.Length <> 5 Then
                                Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO")
                            End If
                            Dim prov As String = cp.Substring(0, 2)
                            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = prov) Then
                                Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO")
                            End If
                            ' The number of matching postal-code rows picks the path: 0 offers to
                            ' add the code and then reads it back, 1 takes its municipality
                            ' directly, and more lets the user choose one; cancelling either
                            ' dialog rejects the code.
                            Select Case (From x In bd.CodigosPostales Where x.CodigoPostal = cp).Count
                                Case 0
                                    Dim w = New dxwAgregarNuevoCodigoPostal(cp, apCL.dcn.BasesDatos(0), Comun.idColegiado)
                                    If w.ShowDialog Then
                                        ' First throws if the dialog returned true without the
                                        ' code being stored, and that error reaches the general
                                        ' handler.
                                        t.Municipios = bd.CodigosPostales.First(Function(x) x.CodigoPostal = cp).Municipios
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO")
                                    End If
                                Case 1
                                    t.Municipios = bd.CodigosPostales.First(Function(x) x.CodigoPostal = cp).Municipios
                                Case Else
                                    Dim w2 = New dxwMunicipios(bd, cp)
                                    If w2.ShowDialog Then
                                        t.Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = w2.CodigoMunicipio)
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO")
                                    End If
                            End Select
                        End If
                    Case "codigomunicipio"
                        p = 9
                        ' TryCast gives Nothing for a non-string, and VB compares Nothing as equal
                        ' to "", so such values skip the lookup.
                        Dim cm As String = TryCast(e.Value, String)
                        If cm <> "" Then
                            ' First throws when the code is unknown, which surfaces as an
                            ' unexpected error with Punto: 9.
                            Dim muni = (From m In bd.Municipios Where m.CodigoMunicipio = cm).First
                            Dim provi As String = muni.Provincias.Nombre
                            teProvincia.EditValue = provi
                            tePoblacion.EditValue = muni.Nombre
                            ' A municipality in the province named Sevilla turns the
                            ' interterritorial-service flag off, since that service means work
                            ' outside that province.
                            If provi.ToUpper = "SEVILLA" Then
                                t.ServicioInterterritorial = False
                            End If
                        End If
                    Case "serviciointerterritorial"
                        p = 10
                        ' The flag is accepted when it is being cleared, or when the work has a
                        ' postal code not starting with "41". For example, "29001" with true
                        ' passes, while "41001" or an empty code with true returns a critical
                        ' error through ev.
                        If Not DirectCast(e.Value, Boolean) OrElse (t.CodigoPostal.NothingAVacio <> "" AndAlso Not t.CodigoPostal.StartsWith("41")) Then

                        Else
                            ev = New ErrorValidacion(Nothing, sender, "Seleccione esta opción solo cuando el trabajo se realice fuera de la provincia de Sevilla.", Nothing, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
                            e.IsValid = False
                        End If
                End Select
            End If
        Catch ex As TSException
            ' Only codes matching ERROR_SIMPLE.* are shown and mark the value invalid.
            If TSException.Es(ex, "ERROR_SIMPLE.*") Then
                DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
                e.IsValid = False
            End If
        Catch ex As Exception
            ' Any other failure rejects the value, is reported through
            ' Comun.ErrorNoControladoApCL, and is shown together with the step number.
            e.IsValid = False
            Comun.ErrorNoControladoApCL(apCL, ex)
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message & " Punto: " + p.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' UNLOADED
    ''' </summary>
    Private Sub ucComEncargo_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If apCL.Estado = EstadosCablin.Modificado Then
            Dim d As Documentos = Me.DataContext
        End If
    End Sub

    ''' <summary>
    ''' Opens a new entity editor for promoters in the main window's document group, reusing apCL's
    ''' configuration, connection and parameters; the control must be hosted in a dxwInicio window
    ''' or the cast fails.
    ''' </summary>
    Private Sub btNuevoPromotor_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim uc = New PelroNix.ucEntidad("promotores")
        Dim cli As PelroNix.dxwInicio = Window.GetWindow(Me)
        ApCabLin.AbrirUcCL(uc, cli.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, Nothing, True, _
                                Nothing, _
                                AddressOf Comun.Diseño, _
                                AddressOf Comun.ErrorNoControladoApCL)
    End Sub

    ''' <summary>
    ''' Same as the promoter button, but opens the editor for collaborators.
    ''' </summary>
    Private Sub btNuevoColaborador_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim uc = New PelroNix.ucEntidad("colaboradores")
        Dim cli As PelroNix.dxwInicio = Window.GetWindow(Me)
        ApCabLin.AbrirUcCL(uc, cli.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, Nothing, True, _
                                Nothing, _
                                AddressOf Comun.Diseño, _
                                AddressOf Comun.ErrorNoControladoApCL)
    End Sub

    Private Sub beOtrasFases_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Dim docu As Documentos = apCL.DataContext
        ' The phase is changed only while the container's save button is enabled.
        If apCL.ContenedorCL.btGuardar.IsEnabled Then
            Dim dx = New dxwSeleccionarOtrasFases(bd, docu.Trabajos)
            If dx.ShowDialog Then
                ' Both the enumeration id and its description are stored, so the text shown
                ' matches the linked phase.
                docu.idOtrasFases = dx.Fase.idEnumeracion
                docu.DescripcionFaseUnica = dx.Fase.Descripcion
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs after an accepted value has been written back, so it reads the updated Trabajos.
    ''' </summary>
    Private Sub apCL_CampoActualizado(sender As Object, e As DataTransferEventArgs) Handles apCL.CampoActualizado
        Dim li As tsLayoutItem = sender.parent
        Dim docu As Documentos = apCL.DataContext
        Dim t As Trabajos = docu.Trabajos
        Select Case li.PropiedadesTS.NombreCampo.ToLower
            Case "codigopostal"
                ' A non-empty code shows the town and province names derived from it; an empty one
                ' clears the names, the municipality and its code so none is left stale.
                If t.CodigoPostal <> "" Then
                    tePoblacion.EditValue = t.NombrePoblacion
                    teProvincia.EditValue = t.NombreProvincia
                Else
                    tePoblacion.EditValue = ""
                    teProvincia.EditValue = ""
                    t.Municipios = Nothing
                    t.CodigoMunicipio = ""

                End If
            Case "descripcionfaseunica"
                ' A typed description that matches no enumeration in group "DOF" drops the id
                ' link, keeping the id and the text consistent.
                If Not bd.Enumeraciones.Any(Function(x) x.GruposEnumeraciones.Grupo = "DOF" And x.Descripcion = docu.DescripcionFaseUnica) Then
                    docu.idOtrasFases = Nothing
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Clears the id and the description together, only while saving is possible.
    ''' </summary>
    Private Sub BiCancelarOtrasFases_Click(sender As Object, e As RoutedEventArgs)
        If apCL.ContenedorCL.btGuardar.IsEnabled Then
            Dim docu As Documentos = apCL.DataContext
            docu.idOtrasFases = Nothing
            docu.DescripcionFaseUnica = ""
        End If
    End Sub

    Private Sub BiVerFicheroEscaneado_Click(sender As Object, e As RoutedEventArgs)
        Dim d As Documentos = apCL.DataContext
        ' NothingAVacio treats Nothing as empty; an existing file is opened with the application
        ' associated with it.
        If d.FicheroEscaneado.NothingAVacio <> "" Then
            If IO.File.Exists(d.FicheroEscaneado) Then
                Process.Start(d.FicheroEscaneado)
            Else
                DevExpress.Xpf.Core.DXMessageBox.Show("No existe el documento " + d.FicheroEscaneado, "Error")
            End If
        Else
            DevExpress.Xpf.Core.DXMessageBox.Show("No se ha asignado ningún documento externo", "Atención")
        End If
    End Sub

    Private Sub tvArqInter_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles tvArqInter.CellValueChanged
        ' A typed company NIF is looked up in Sociedades to fill the company name; an unknown NIF
        ' clears both fields, so a row never keeps an unmatched NIF.
        Dim d As ArqInter = e.Row
        Select Case e.Column.FieldName.ToLower
            Case "nifsdadtmp"
                Dim s = bd.Sociedades.FirstOrDefault(Function(x) x.NIF = d.NIFSdadTmp)
                If Not s Is Nothing Then
                    d.RazonSocialSdadTmp = s.RazonSocial

                Else
                    d.RazonSocialSdadTmp = ""
                    d.NIFSdadTmp = ""
                End If
        End Select
    End Sub

End Class
