' A WPF editing view for one Trabajos record, plugged into a tsWPF.ApCabLin host. The host calls
' the IApCabLin members here to get the entity context, the record, the tab title and the
' permissions, and it raises the events this class handles. Two fields carry the shared state: bd
' is the context built in ObtieneContexto and used by every lookup, and ra is the record returned
' by ObtieneDataContext, which the new-document button and the delete check read. Postal-code and
' municipality validation fill in the location; state changes set the creation data and the
' read-only status. The documents grid and the new-document button open each document in its own
' panel chosen by document class, and deletions go through a separate short-lived context.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports PKICOAS
Imports System.Windows
Imports tsl5
Imports tsl5.Extensiones

Partial Public Class ucTrabajo
    Implements tsWPF.IApCabLin

    ''' <summary>
    ''' The work being edited. ObtieneDataContext sets it, either to a fresh instance when no key is
    ''' given or to the row loaded from bd. NuevoDocumento_ItemClick and apCL_AntesEliminar read it
    ''' later.
    ''' </summary>
    Private ra As bdCOASVD.Trabajos
    ''' <summary>
    ''' Context created in ObtieneContexto. Every lookup in this class (Enumeraciones, Provincias,
    ''' CodigosPostales, Municipios, GruposTrabajo, TiposDocumentos) runs through it, so it has to
    ''' exist before any handler or validation fires.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses below attach as soon as EstableceApCabLin
    ''' assigns the host. Until then, none of the apCL handlers run.
    ''' </summary>
    Private WithEvents apCL As tsWPF.ApCabLin
    ''' <summary>
    ''' Set from outside this class. It picks the tab title, the TIPTRA.VISADO or TIPTRA.REGISTRO
    ''' type given to new works, and whether the intercolegial item stays visible.
    ''' </summary>
    Friend TrabajoVisado As Boolean

    ''' <summary>
    ''' Runs after a bound field has been written back. The layout item is the sender's parent, and
    ''' its NombreCampo selects the action; only codigopostal is handled. A non-empty code shows the
    ''' town and province that validation already resolved through Trabajo.Municipios. A cleared
    ''' code also clears the municipality and both display editors, so no stale town remains.
    ''' </summary>
    Private Sub apCL_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles apCL.CampoActualizado
        Dim TSL As tsWPF.tsLayoutItem
        Dim Trabajo As bdCOASVD.Trabajos = apCL.DataContext
        TSL = sender.parent
        Select Case TSL.PropiedadesTS.NombreCampo.ToLower
            Case "codigopostal"
                ' VB string comparison treats Nothing as "", so a null postal code takes the
                ' clearing branch as well.
                If Trabajo.CodigoPostal <> "" Then
                    tePoblacion.EditValue = Trabajo.NombrePoblacion
                    teProvincia.EditValue = Trabajo.NombreProvincia
                Else
                    tePoblacion.EditValue = ""
                    teProvincia.EditValue = ""
                    Trabajo.Municipios = Nothing
                    Trabajo.CodigoMunicipio = ""
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Hidden keeps the item's space in the layout, unlike Collapsed. Only registro works lose the
    ''' item; visado works keep it.
    ''' </summary>
    Private Sub apCL_Cargado() Handles apCL.Cargado
        If Not TrabajoVisado Then
            liTramitacionItercolegial.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
    ''' <summary>
    ''' Only the listed document-identifying columns open anything. When the row has a
    ''' TiposDocumentos, class CFO or DevolucionCFO opens ucDocumentoCFO; otherwise the lowercased
    ''' type code picks ucComEncargo, ucSolRegistro, ucDocumentoDesglosado, or the generic
    ''' ucDocumento. For example, a type Codigo "COMUN.ENCARGO PROF." becomes "comun.encargo prof."
    ''' and opens ucComEncargo.
    ''' </summary>
    Private Sub apCL_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles apCL.Enlazar
        Select Case Celda.Column.FieldName.ToLower
            Case "nrl", "descripciontipodocumento", "numeroexpedientedocumento", "tiposdocumentos.descripcion", "descripciontipodocumentoextendida"
                Dim doc As bdCOASVD.Documentos
                Dim idDocumento As Integer
                doc = Celda.RowData.row
                idDocumento = doc.idDocumento
                Dim cv As dxwInicio
                ' The window is cast to dxwInicio because its grupodoc group receives the new
                ' panels. This handler therefore expects the control to be hosted in that window.
                cv = Window.GetWindow(Me)
                If doc.TiposDocumentos IsNot Nothing Then
                    Select Case CType(doc.TiposDocumentos.Clase, bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum)
                        Case bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.CFO, bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.DevolucionCFO
                            Dim ap As New ucDocumentoCFO(doc.idTrabajo, Nothing, doc.idDocumento)
                            AbrirApEnPestaña(ap, doc.idDocumento, True)
                        Case Else
                            Select Case doc.TiposDocumentos.Codigo.ToLower
                                Case "comun.encargo prof."
                                    Dim ucc As New ucComEncargo(doc.idTrabajo)
                                    ucc.apclTR = apCL
                                    ' This branch forwards this host's dcfg, dcn, dsc and
                                    ' OtrosParametros unchanged. Unlike the solicitud and generic
                                    ' branches, it passes Nothing instead of the
                                    ' "ucTrabajo.<idTrabajo>" array.
                                    tsWPF.ApCabLin.AbrirUcCL(ucc, cv.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, idDocumento, True, Nothing, AddressOf Diseño, AddressOf ErrorNoControladoApCL)
                                Case "solicitud de registro"
                                    Dim ucs As New ucSolRegistro(doc.idTrabajo)
                                    ucs.apclTR = apCL

                                    ' The array holds a single string built from the work key;
                                    ' work 42, for example, gives "ucTrabajo.42".
                                    tsWPF.ApCabLin.AbrirUcCL(ucs, cv.grupodoc, New String() {"ucTrabajo." & doc.idTrabajo.ToString}, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, idDocumento, True, Nothing, AddressOf Diseño, AddressOf ErrorNoControladoApCL)
                                Case "ad.guma"
                                    Dim ap As New ucDocumentoDesglosado(doc.idTrabajo, Nothing, doc.idDocumento)
                                    AbrirApEnPestaña(ap, doc.idDocumento, True)
                                Case Else
                                    Dim ucd As New ucDocumento(doc.idTrabajo, Nothing)
                                    tsWPF.ApCabLin.AbrirUcCL(ucd, cv.grupodoc, New String() {"ucTrabajo." & doc.idTrabajo.ToString}, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, idDocumento, True, Nothing, AddressOf Diseño, AddressOf ErrorNoControladoApCL)
                            End Select

                    End Select
                Else
                    ' Rows without a TiposDocumentos are routed only by their description text.
                    ' With no class check here, any description other than the three listed opens
                    ' the generic ucDocumento.
                    Select Case doc.DescripcionTipoDocumento.ToLower
                        Case "comun.encargo prof."
                            Dim ucc As New ucComEncargo(doc.idTrabajo)
                            ucc.apclTR = apCL
                            tsWPF.ApCabLin.AbrirUcCL(ucc, cv.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, idDocumento, True, Nothing, AddressOf Diseño, AddressOf ErrorNoControladoApCL)
                        Case "solicitud de registro"
                            Dim ucs As New ucSolRegistro(doc.idTrabajo)
                            ucs.apclTR = apCL

                            tsWPF.ApCabLin.AbrirUcCL(ucs, cv.grupodoc, New String() {"ucTrabajo." & doc.idTrabajo.ToString}, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, idDocumento, True, Nothing, AddressOf Diseño, AddressOf ErrorNoControladoApCL)
                        Case "ad.guma"
                            Dim ap As New ucDocumentoDesglosado(doc.idTrabajo, Nothing, doc.idDocumento)
                            AbrirApEnPestaña(ap, doc.idDocumento, True)
                        Case Else
                            Dim ucd As New ucDocumento(doc.idTrabajo, Nothing)
                            tsWPF.ApCabLin.AbrirUcCL(ucd, cv.grupodoc, New String() {"ucTrabajo." & doc.idTrabajo.ToString}, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, idDocumento, True, Nothing, AddressOf Diseño, AddressOf ErrorNoControladoApCL)

                    End Select

                End If
        End Select
    End Sub

    ''' <summary>
    ''' On NuevoConGuardado, this stamps the creation time, clears and disables the intercolegial
    ''' option, and assigns the work type from TrabajoVisado. On ConsultaConModificacion, it decides
    ''' between read-only and editable and whether the work may be deleted. Any exception is shown
    ''' in a message box and goes no further.
    ''' </summary>
    Private Sub apCL_EstadoCambiado(EstadoAnterior As tsWPF.EstadosCablin, EstadoNuevo As tsWPF.EstadosCablin) Handles apCL.EstadoCambiado
        Try
            Dim Trabajo As bdCOASVD.Trabajos
            Dim Tipo As bdCOASVD.Enumeraciones

            Trabajo = apCL.DataContext

            Select Case EstadoNuevo
                Case tsWPF.EstadosCablin.NuevoConGuardado
                    ' The time comes from bdCOASVD.Utilidades.AhoraSqlServer through the shared
                    ' context, not from DateTime.Now.
                    Trabajo.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                    ceInterterritorial.IsEnabled = False
                    ceInterterritorial.IsChecked = False
                    If TrabajoVisado Then
                        ' First throws when no Enumeraciones row has this code. The catch then
                        ' shows the message, and the type stays unset.
                        Tipo = (From x As bdCOASVD.Enumeraciones In bd.Enumeraciones Where x.Codigo = "TIPTRA.VISADO").First
                    Else
                        Tipo = (From x As bdCOASVD.Enumeraciones In bd.Enumeraciones Where x.Codigo = "TIPTRA.REGISTRO").First
                        ceInterterritorial.IsEnabled = False
                        ceInterterritorial.IsChecked = False
                    End If
                    ' Setting both the key and the navigation property makes
                    ' Trabajo.Enumeraciones.Codigo available before saving;
                    ' NuevoDocumento_ItemClick reads that code.
                    Trabajo.idTipoActuacion = Tipo.idEnumeracion
                    Trabajo.Enumeraciones = Tipo
                Case tsWPF.EstadosCablin.ConsultaConModificacion

                    ' Editability rule: the work stays editable when it has no documents, or none
                    ' of type encargo or solicitud de registro, or at least one such document with
                    ' idEstado 2, 10 or 11. Example: a work whose only typed document is an
                    ' encargo with idEstado 5 becomes read-only.
                    Dim PuedeModificarse As Boolean
                    ' Count is an Integer converted to Boolean, so any non-zero count enters this
                    ' branch.
                    If Trabajo.Documentos.Count Then
                        ' The idTipoDocumento test comes first so TiposDocumentos is only read on
                        ' typed rows. Codes are lowercased, so "SOLICITUD DE REGISTRO" matches as
                        ' well.
                        If Trabajo.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso (x.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or x.TiposDocumentos.Codigo.ToLower = "solicitud de registro")) Then
                            PuedeModificarse = Trabajo.Documentos.Any(Function(x) (x.idTipoDocumento IsNot Nothing AndAlso (x.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." Or x.TiposDocumentos.Codigo.ToLower = "solicitud de registro")) AndAlso (x.idEstado = 2 Or x.idEstado = 10 Or x.idEstado = 11))
                        Else
                            PuedeModificarse = True
                        End If
                    Else
                        PuedeModificarse = True
                    End If

                    If Not PuedeModificarse Then
                        apCL.EstableceSoloLectura()
                    Else
                        apCL.CambiarEstado(tsWPF.EstadosCablin.ConsultaConModificacion, tsWPF.EstadosCablin.ConsultaConModificacion, True)
                    End If
                    ' The whole work can be deleted only while no document has an NRL or a
                    ' NumeroExpedienteDocumento. This runs whether or not the form just became
                    ' read-only.
                    apCL.ContenedorCL.btEliminar.IsEnabled = Not Trabajo.Documentos.Any(Function(x) x.NRL IsNot Nothing Or x.NumeroExpedienteDocumento IsNot Nothing)
            End Select
            ' Reached for every state, including those not listed above, so the group combo always
            ' lists only the groups of the current idTipoActuacion.
            EstableceGrupoTrabajo(Trabajo.idTipoActuacion)
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub


    ''' <summary>
    ''' Branches reject a value by throwing a TSException. The catch shows its message and sets
    ''' e.IsValid to False, which keeps the editor from accepting the value.
    ''' </summary>
    Private Sub uctrabajo_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
        Try
            ' Late-bound access through the sender's parent layout item. Editors that have no
            ' PropiedadesTS are ignored.
            Dim propiedadests As tsWPF.PropiedadesTS = sender.parent.propiedadests
            If propiedadests Is Nothing Then Exit Sub
            Dim Trabajo As bdCOASVD.Trabajos = apCL.DataContext
            Select Case propiedadests.NombreCampo.ToLower
                Case "codigopostal"

                    ' An empty postal code is accepted as is. Otherwise the code must have exactly
                    ' 5 characters, and its first two must be an existing CodigoProvincia. For
                    ' example, "41001" checks province "41", then counts the CodigosPostales rows
                    ' with that exact code.
                    If e.Value IsNot Nothing AndAlso e.Value.ToString() <> "" Then
                        Dim codPostal As String
                        codPostal = e.Value.ToString
                        If codPostal.Length <> 5 Then
                            Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                        End If
                        Dim CodigoProvincia As String
                        CodigoProvincia = codPostal.Substring(0, 2)
                        If Not (From x As bdCOASVD.Provincias In bd.Provincias Where x.CodigoProvincia = CodigoProvincia).Any Then
                            Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                        End If
                        ' The row count picks the path. With 0 rows, the user may add the code
                        ' through a dialog, and the new row is then re-read from the database.
                        ' With 1 row, its municipality is used directly. With more than one,
                        ' dxwMunicipios lets the user pick, and both the code and the entity are
                        ' set.
                        Select Case (From x As bdCOASVD.CodigosPostales In bd.CodigosPostales Where x.CodigoPostal = codPostal).Count
                            Case 0
                                Dim NuevoCodigo As New dxwAgregarNuevoCodigoPostal(codPostal, apCL.dcn.BasesDatos(0), idColegiado)
                                Dim Resultado As Boolean?
                                Resultado = NuevoCodigo.ShowDialog
                                ' ShowDialog returns a Boolean?. A Nothing result counts as False
                                ' in this If, so closing the dialog rejects the code.
                                If Resultado Then
                                    Dim CP As bdCOASVD.CodigosPostales = (From x As bdCOASVD.CodigosPostales In bd.CodigosPostales Where x.CodigoPostal = codPostal).First
                                    Trabajo.Municipios = CP.Municipios
                                Else
                                    Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                End If
                            Case 1
                                Dim Cp1 As bdCOASVD.CodigosPostales = (From x As bdCOASVD.CodigosPostales In bd.CodigosPostales Where x.CodigoPostal = codPostal).First


                                Trabajo.Municipios = Cp1.Municipios
                            Case Else
                                Dim dxMu As New dxwMunicipios(bd, codPostal)
                                Dim Resultado As Boolean?
                                Resultado = dxMu.ShowDialog
                                If Resultado Then
                                    Trabajo.CodigoMunicipio = dxMu.CodigoMunicipio
                                    Trabajo.Municipios = (From x As bdCOASVD.Municipios In bd.Municipios Where x.CodigoMunicipio = dxMu.CodigoMunicipio).First
                                Else
                                    Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                End If
                        End Select
                    End If
                ' Shows the municipality's province and allows the intercolegial option only for
                ' visado works outside SEVILLA. For example, a visado work in a municipality of
                ' another province enables the box, while the same work in SEVILLA disables and
                ' unchecks it.
                Case "codigomunicipio"

                    If e.Value IsNot Nothing Then
                        Dim CodigoMunicipio As String
                        ' TryCast yields Nothing for non-string values, and Nothing <> "" is False
                        ' in VB, so such values skip the block.
                        CodigoMunicipio = TryCast(e.Value, String)

                        If CodigoMunicipio <> "" Then
                            Dim idEnum As Integer
                            ' The TIPTRA.VISADO id is compared below with the work's
                            ' idTipoActuacion. First throws if the code is missing, and the catch
                            ' then marks the value invalid.
                            idEnum = (From en As bdCOASVD.Enumeraciones In bd.Enumeraciones Where en.Codigo = "TIPTRA.VISADO" Select en.idEnumeracion).First

                            Dim NombreProvincia As String
                            ' First throws when no municipality has this code, so an unknown code
                            ' also ends as an invalid value.
                            NombreProvincia = (From m As bdCOASVD.Municipios In bd.Municipios Where m.CodigoMunicipio = CodigoMunicipio).First.Provincias.Nombre
                            teProvincia.EditValue = NombreProvincia
                            ' The province name must equal "SEVILLA" exactly, in upper case, for
                            ' the option to be disabled on those grounds.
                            If teProvincia.EditValue = "SEVILLA" Or Trabajo.idTipoActuacion <> idEnum Then
                                ceInterterritorial.IsEnabled = False
                                ceInterterritorial.IsChecked = False
                            Else
                                ceInterterritorial.IsEnabled = True
                                ' The question is asked only while a new work is being created and
                                ' the service is not yet set. The answer pre-checks the box: Yes
                                ' checks it, No leaves it unchecked.
                                If apCL.Estado = tsWPF.EstadosCablin.NuevoConGuardado And Not Trabajo.ServicioInterterritorial Then
                                    ceInterterritorial.IsChecked = DXMessageBox.Show("¿Desea tramitar el visado de los documentos por el Procedimiento de Cooperación Intercolegial?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
            e.IsValid = False
        End Try
    End Sub

    ''' <summary>
    ''' The tab heading depends only on TrabajoVisado, not on the loaded record.
    ''' </summary>
    Public ReadOnly Property Titulo As String Implements tsWPF.IApCabLin.Titulo
        Get
            If TrabajoVisado Then
                Return "Trabajo Visado"
            Else
                Return "Trabajo Registro"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Name of the key property. The host hands its value back to ObtieneDataContext.
    ''' </summary>
    Public ReadOnly Property CampoIndice As String Implements tsWPF.IApCabLin.CampoIndice
        Get
            Return "idTrabajo"
        End Get
    End Property

    Public ReadOnly Property NombreTablaBase As String Implements tsWPF.IApCabLin.NombreTablaBase
        Get
            Return "Trabajos"
        End Get
    End Property

    ''' <summary>
    ''' The host must call this before any event is expected; assigning the WithEvents field is what
    ''' hooks up the handlers.
    ''' </summary>
    Public Sub EstableceApCabLin(ApCabLin As tsWPF.ApCabLin) Implements tsWPF.IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub

    ''' <summary>
    ''' Builds a context on the first database in dcn and keeps it in bd for all later queries. Each
    ''' call replaces bd.
    ''' </summary>
    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements tsWPF.IApCabLin.ObtieneContexto
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    ''' <summary>
    ''' All five permissions are always granted. Actual restrictions come from the read-only switch
    ''' in apCL_EstadoCambiado and from the checks in apCL_AntesEliminar.
    ''' </summary>
    Public Function ObtienePermisos() As tsWPF.Permisos Implements tsWPF.IApCabLin.ObtienePermisos
        Dim p As New tsWPF.Permisos

        p.Consultar = True
        p.Eliminar = True
        p.Modificar = True
        p.Otros = True
        p.Nuevos = True
        Return p
    End Function

    ''' <summary>
    ''' ToList materialises the groups, so the combo binds to a fixed list until the next state
    ''' change calls this method again.
    ''' </summary>
    Private Sub EstableceGrupoTrabajo(idTipoActuacion As Integer)
        Dim Lista As List(Of bdCOASVD.GruposTrabajo)
        Lista = (From d As bdCOASVD.GruposTrabajo In bd.GruposTrabajo Where d.idTipoActuacion = idTipoActuacion Select d).ToList
        Me.cbGrupoTrabajo.ItemsSource = Lista
    End Sub

    ''' <summary>
    ''' Saves first; if Guardar returns True, the handler stops. A visado work with no encargo is
    ''' forced to create one, and a registro work with no solicitud is forced to create one.
    ''' Otherwise the user picks a type. Each class then checks for pending documents and opens a
    ''' new panel, flagging Abrir when an unsaved panel for this work already exists.
    ''' </summary>
    Private Sub NuevoDocumento_ItemClick(sender As Object, e As ItemClickEventArgs) Handles btNuevoDocumento.ItemClick
        If apCL.Guardar(sender, e, True, True) Then Exit Sub

        ' Set to True when GrupoDocumentos already holds a new, unsaved panel of the same kind for
        ' this work. It is passed on to AbrirUcCL or AbrirApEnPestaña.
        Dim Abrir As Boolean = False
        Dim ClaseDocumento As Integer? = Nothing
        Dim TrabajoCreadoEnSesion As Boolean = False
        Dim Tipo As bdCOASVD.TiposDocumentos = Nothing

        ' Reads ra.Enumeraciones, which apCL_EstadoCambiado assigns for new works and which is
        ' loaded with the row for existing ones.
        If ra.Enumeraciones.Codigo = "TIPTRA.VISADO" Then
            If Not ra.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.TiposDocumentos.Clase = bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.ComunicacionEncargo) Then
                ' ClaseDocumento holds the ClaseTipoDocumentoEnum value of the chosen type.
                ClaseDocumento = bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.ComunicacionEncargo
                ' The type row is looked up by code within the work's own group, so each group
                ' needs its own COMUN.ENCARGO PROF. row; First throws when it has none.
                Tipo = (From td In bd.TiposDocumentos Where td.Codigo = "COMUN.ENCARGO PROF." And td.idGrupoTrabajo = ra.idGrupoTrabajo).First
            End If
        Else
            If Not ra.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.TiposDocumentos.Clase = bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.SolicitudRegistro) Then
                ClaseDocumento = bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.SolicitudRegistro
                Tipo = (From td In bd.TiposDocumentos Where td.Codigo = "SOLICITUD DE REGISTRO" And td.idGrupoTrabajo = ra.idGrupoTrabajo).First
            End If
        End If

        If Not ClaseDocumento.HasValue Then
            Dim Dx As New dxwSeleccionarTipoDocumento(bd, ra.idGrupoTrabajo)
            ' Cancelling the dialog leaves ClaseDocumento empty, so nothing is created.
            If Dx.ShowDialog Then
                Tipo = Dx.Tipo
                ClaseDocumento = Tipo.Clase
            End If
        End If
        ' Dispatches on the class of the forced or chosen type. Tipo is always set whenever
        ' ClaseDocumento has a value.
        If ClaseDocumento.HasValue Then
            Select Case CType(ClaseDocumento.Value, bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum)

                Case bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.ComunicacionEncargo
                    ' An encargo cannot be started until the work has a municipality.
                    If ra.CodigoMunicipio Is Nothing Then
                        DXMessageBox.Show("La población es obligatoria", "Atención", MessageBoxButton.OK)
                        Exit Sub
                    End If

                    ' A new encargo is refused while any existing document of this type has an
                    ' idEstado other than 1, 9 or 12. Example: an encargo at idEstado 2 shows the
                    ' message below, while encargos all at idEstado 9 allow a new one.
                    If ra.Documentos.Where(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.idTipoDocumento.Value = Tipo.idTipoDocumento AndAlso x.idEstado <> 9 And x.idEstado <> 12 And x.idEstado <> 1).Count = 0 Then
                        ' Looks for an open, unsaved encargo panel by its tag, then compares the
                        ' panel form's idTr with this work's key.
                        Dim ListaCop = From p In apCL.GrupoDocumentos.Items Select CType(p, DocumentPanel)
                        Dim ListaPanels = ListaCop.Where(Function(p) p.Tag = "ucComEncargo.Comunicación Encargo.NUEVO").ToList
                        For Each doc In ListaPanels
                            Dim cl As tsWPF.ContenedorCabLin
                            cl = doc.Content
                            Dim uc As ucComEncargo = cl.Aplicacion.uc
                            If uc.idTr = ra.idTrabajo Then
                                Abrir = True
                                Exit For
                            End If
                        Next
                        Dim ucce As New ucComEncargo(ra.idTrabajo)
                        ucce.apclTR = apCL
                        Dim cv As dxwInicio
                        cv = Window.GetWindow(Me)
                        tsWPF.ApCabLin.AbrirUcCL(ucce, cv.grupodoc, New String() {"ucTrabajo." & ra.idTrabajo.ToString}, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, Nothing, Abrir, Nothing, AddressOf Diseño, AddressOf ErrorNoControladoApCL)

                    Else
                        DXMessageBox.Show("El trabajo actual tiene una comunicación de encargo pendiente de visado o en preparación. Modifique ésta en vez de generar una nueva.", "Atención", MessageBoxButton.OK)

                    End If

                Case bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.SolicitudRegistro
                    ' Any existing solicitud of this type blocks a new one, whatever its idEstado.
                    If ra.Documentos.ToList.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.idTipoDocumento.Value = Tipo.idTipoDocumento) Then
                        DXMessageBox.Show("El trabajo actual ya tiene una solicitud de registro.", "Atención", MessageBoxButton.OK)
                    Else
                        Dim ListaCop = From p In apCL.GrupoDocumentos.Items Select CType(p, DocumentPanel)
                        Dim ListaPanels = ListaCop.Where(Function(p) p.Tag = "ucSolRegistro.Solicitud de Registro.NUEVO").ToList
                        For Each doc In ListaPanels
                            Dim cl As tsWPF.ContenedorCabLin
                            cl = doc.Content
                            Dim uc As ucSolRegistro = cl.Aplicacion.uc
                            If uc.idTr = ra.idTrabajo Then
                                Abrir = True
                                Exit For
                            End If
                        Next
                        Dim ucsr As New ucSolRegistro(ra.idTrabajo)
                        ucsr.apclTR = apCL
                        Dim cv As dxwInicio
                        cv = Window.GetWindow(Me)
                        tsWPF.ApCabLin.AbrirUcCL(ucsr, cv.grupodoc, New String() {"ucTrabajo." & ra.idTrabajo.ToString}, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, Nothing, Abrir, Nothing, AddressOf Diseño, AddressOf ErrorNoControladoApCL)
                    End If
                Case bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.DocumentoDesglosado
                    ' For this class a pending document (idEstado below 5, or 10) only triggers a
                    ' warning; processing continues.
                    If ra.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.idTipoDocumento = Tipo.idTipoDocumento AndAlso (x.idEstado < 5 Or x.idEstado = 10)) Then
                        DXMessageBox.Show("Atención, ya existe un Documento Administrativo para el procedimiento de tramitación por parte del SOLDEREL ante la GUMA pendiente de envío. Sólo debe enviar uno nuevo si hay una comunicación de encargo nueva.", "Atención")
                    End If
                    Dim ConfiguracionGuma As String
                    ' CONF.GTGUMA's ValorAlfabetico1 is a comma-separated list of group codes.
                    ' Wrapping it in commas makes Contains match whole codes only. Example:
                    ' "A1,B2" becomes ",A1,B2,", so group "A1" matches ",A1," while group "A" does
                    ' not match ",A,".
                    ConfiguracionGuma = "," & ((From x As bdCOASVD.Enumeraciones In bd.Enumeraciones Where x.Codigo = "CONF.GTGUMA").First.ValorAlfabetico1) & ","
                    Dim GrupoGuma As bdCOASVD.GruposTrabajo
                    GrupoGuma = Nothing
                    If ra.idGrupoTrabajo IsNot Nothing Then
                        GrupoGuma = (From x As bdCOASVD.GruposTrabajo In bd.GruposTrabajo Where x.idGrupoTrabajo = ra.idGrupoTrabajo).FirstOrDefault
                    End If

                    If GrupoGuma IsNot Nothing AndAlso ConfiguracionGuma.Contains("," & GrupoGuma.Codigo & ",") Then
                        ' Only works whose uppercased NombrePoblacion equals SEVILLA get this
                        ' document. "Sevilla" passes, while any other town shows the message
                        ' below.
                        If ra.NombrePoblacion.NothingAVacio.ToUpper = "SEVILLA" Then
                            Dim ListaCop = From p In apCL.GrupoDocumentos.Items Select CType(p, DocumentPanel)
                            Dim ListaPanels = ListaCop.Where(Function(p) p.Tag = "DocumentoDesglosado.Nuevo").ToList
                            For Each doc In ListaPanels
                                ' These panels hold a ContenedorAplicacion read through
                                ' _Aplicacion, unlike the CabLin panels whose Content is a
                                ' ContenedorCabLin. Each tag therefore has to match the kind the
                                ' cast expects.
                                Dim cl As tsWPF.ContenedorAplicacion
                                cl = doc.Content
                                Dim uc As ucDocumentoDesglosado = cl._Aplicacion
                                If uc.idTr = ra.idTrabajo Then
                                    Abrir = True
                                    Exit For
                                End If
                            Next
                            Dim ap As New ucDocumentoDesglosado(ra.idTrabajo, Tipo.idTipoDocumento, Nothing)
                            ' Passes "" as the document id; opening an existing desglosado from
                            ' the grid passes its idDocumento instead.
                            AbrirApEnPestaña(ap, "", Abrir)
                        Else
                            DXMessageBox.Show("Este servicio solo está disponible para trabajos en el municipio de Sevilla capital", "Atención")
                        End If
                    Else
                        DXMessageBox.Show("Este servicio no está disponible para este tipo de trabajo", "Atención")
                    End If

                Case bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.CFO, bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.DevolucionCFO
                    ' AndAlso binds tighter than OrElse, so an existing document of this type
                    ' counts as pending when its idEstado is not 1, 9 or 12; 10 is already covered
                    ' by that. Example: an existing CFO at idEstado 12 allows a new one.
                    If ra.Documentos.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.idTipoDocumento = Tipo.idTipoDocumento AndAlso (x.idEstado <> 1 AndAlso x.idEstado <> 9 AndAlso x.idEstado <> 12 OrElse x.idEstado = 10)) Then
                        DXMessageBox.Show($"Atención, ya existe un {Tipo.Descripcion} pendiente.", "Atención")
                    Else
                        Dim ConfiguracionCfo As String
                        ' Uses the same comma-wrapped whole-code test as the GUMA check, reading
                        ' the list from CONF.GTCFO.
                        ConfiguracionCfo = "," & ((From x As bdCOASVD.Enumeraciones In bd.Enumeraciones Where x.Codigo = "CONF.GTCFO").First.ValorAlfabetico1) & ","
                        Dim GrupoCfo As bdCOASVD.GruposTrabajo
                        GrupoCfo = Nothing
                        If ra.idGrupoTrabajo Is Nothing Then
                            GrupoCfo = Nothing
                        Else
                            GrupoCfo = (From x As bdCOASVD.GruposTrabajo In bd.GruposTrabajo Where x.idGrupoTrabajo = ra.idGrupoTrabajo).FirstOrDefault
                        End If

                        If GrupoCfo IsNot Nothing AndAlso ConfiguracionCfo.Contains("," & GrupoCfo.Codigo & ",") Then
                            ' Checks the most recently created comunicación de encargo. When it
                            ' has ArqInter rows, at least one must carry a DIRECCION DE OBRA
                            ' percentage above 0.
                            Dim UltimoDocumento As bdCOASVD.Documentos = ra.Documentos.Where(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.TiposDocumentos.Clase = bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.ComunicacionEncargo).OrderByDescending(Function(x) x.FechaCreacion).FirstOrDefault
                            If UltimoDocumento IsNot Nothing AndAlso UltimoDocumento.ArqInter.Any Then
                                If Not UltimoDocumento.ArqInter.Any(Function(x) x.PorcentajeDIREOBRA > 0) Then
                                    Throw New PKICOAS.TSException("La comunicación de encargo no tiene definido ningún % de intervención para la fase DIRECCION DE OBRA", "ERROR_COMUN", Nothing)
                                End If
                            End If
                            Dim ListaCop = From p In apCL.GrupoDocumentos.Items Select CType(p, DocumentPanel)
                            Dim ListaPanels = ListaCop.Where(Function(p) p.Tag = "DocumentoCFO.Nuevo").ToList
                            For Each doc In ListaPanels
                                Dim cl As tsWPF.ContenedorAplicacion
                                cl = doc.Content
                                Dim uc As ucDocumentoCFO = cl._Aplicacion
                                If uc.idTr = ra.idTrabajo Then
                                    Abrir = True
                                    Exit For
                                End If
                            Next
                            Dim ap As New ucDocumentoCFO(ra.idTrabajo, Tipo.idTipoDocumento, Nothing)
                            AbrirApEnPestaña(ap, "", Abrir)
                        Else
                            DXMessageBox.Show("Este tipo de documento no está disponible para este tipo de trabajo", "Atención")
                        End If
                    End If

                ' A registro work may hold only one typed document besides its SOLICITUD DE
                ' REGISTRO; visado works have no such limit. Reuse of an open panel requires both
                ' the same work and the same document type.
                Case Else
                    Dim PEnd = True
                    If ra.Enumeraciones.Codigo = "TIPTRA.REGISTRO" Then
                        Dim listadocs = ra.Documentos.ToList
                        If listadocs.Any(Function(x) x.idTipoDocumento IsNot Nothing AndAlso x.TiposDocumentos.Codigo <> "SOLICITUD DE REGISTRO") Then
                            DXMessageBox.Show("Sólo se permite un documento por trabajo de registro.", "Atención", MessageBoxButton.OK)
                            PEnd = False
                        End If
                    End If
                    If PEnd Then
                        Dim ListaCop = From p In apCL.GrupoDocumentos.Items Select CType(p, DocumentPanel)
                        Dim ListaPanels = ListaCop.Where(Function(p) p.Tag = "ucDocumento.Documento.NUEVO").ToList
                        For Each doc In ListaPanels
                            Dim cl As tsWPF.ContenedorCabLin
                            cl = doc.Content
                            Dim uc As ucDocumento = cl.Aplicacion.uc
                            ' Matching on type as well means that new documents of different types
                            ' for the same work open in separate panels.
                            If uc.idTr = ra.idTrabajo AndAlso uc._TipoDocumento.idTipoDocumento = Tipo.idTipoDocumento Then
                                Abrir = True
                                Exit For
                            End If
                        Next
                        Dim ucd As New ucDocumento(ra.idTrabajo, Tipo)
                        Dim cv As dxwInicio
                        cv = Window.GetWindow(Me)

                        tsWPF.ApCabLin.AbrirUcCL(ucd, cv.grupodoc, New String() {"ucTrabajo." & ra.idTrabajo.ToString}, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, Nothing, Abrir, Nothing, AddressOf Diseño, AddressOf ErrorNoControladoApCL)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The tab shows the work's DescripcionTrabajo, read from the host's current DataContext.
    ''' </summary>
    Public Function ObtieneTituloPestaña() As String Implements tsWPF.IApCabLin.ObtieneTituloPestaña
        Dim trabajo As bdCOASVD.Trabajos
        trabajo = apCL.DataContext
        Return trabajo.DescripcionTrabajo
    End Function

    Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements tsWPF.IApCabLin.EstableceOrigenDatosAuxiliares
        ' Fills the address-type combo with the Enumeraciones whose group is "TD", materialised
        ' once.
        cbTipoDomicilio.ItemsSource = (From t In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "TD").ToList
    End Sub

    ''' <summary>
    ''' With no key, this builds a new work owned by the current colegiado. With a key, it loads
    ''' that work. When the host already had a DataContext, the new record is swapped in and the
    ''' ConsultaConModificacion logic is rerun, so read-only status and groups match it. On any
    ''' exception, the message is shown and ra is returned as it stood before the failed lookup.
    ''' </summary>
    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements tsWPF.IApCabLin.ObtieneDataContext
        Dim dcold As Object = apCL.DataContext
        Try
            If ValorCampoIndice Is Nothing Then
                ra = New bdCOASVD.Trabajos
                ra.idColegiadoCreador = idColegiado
            Else
                Dim idTrabajo As Integer = CType(ValorCampoIndice, Integer)

                ra = (From r In bd.Trabajos Where r.idTrabajo = idTrabajo).First
                If dcold IsNot Nothing Then

                    apCL.DataContext = ra
                    apCL_EstadoCambiado(tsWPF.EstadosCablin.ConsultaConModificacion, tsWPF.EstadosCablin.ConsultaConModificacion)
                End If
            End If
            Dim Documentos As List(Of bdCOASVD.Documentos)
            ' The grid lists documents that have no ArqInter rows, or that have one for the
            ' current colegiado. Example: a document with ArqInter for colegiados 7 and 9 is shown
            ' to 7 and hidden from 8.
            Documentos = ra.Documentos.Where(Function(x) Not x.ArqInter.Any Or x.ArqInter.Any(Function(y) y.idColegiado = idColegiado)).ToList
            gcDocumentos.ItemsSource = Documentos
            Return ra
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error", MessageBoxButton.OK)
            Return ra
        End Try
    End Function


    ''' <summary>
    ''' Checks fresh database state through its own context, which the Using block disposes.
    ''' Deletion is cancelled if any document has a FicherosColegiados row with a FechaEnvio.
    ''' Failing that, it is cancelled if any document has a non-empty ReferenciaPagoAnticipado.
    ''' Cancelar is ByRef, which is how the host learns the result.
    ''' </summary>
    Private Sub apCL_AntesEliminar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable) Handles apCL.AntesEliminar
        Dim eliminarBd As bdCOASVD.COASVDEntities
        Dim Tr As bdCOASVD.Trabajos

        eliminarBd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)

        Using eliminarBd
            ' Unsaved works, whose idTrabajo is 0, skip the checks entirely.
            If ra IsNot Nothing AndAlso ra.idTrabajo > 0 Then
                Tr = (From x In eliminarBd.Trabajos Where x.idTrabajo = ra.idTrabajo).FirstOrDefault
                If Tr IsNot Nothing Then
                    Dim listDocs As List(Of bdCOASVD.Documentos) = Tr.Documentos.ToList
                    ' FicherosColegiados is read from the fresh context, so files sent since this
                    ' view loaded are counted too.
                    If listDocs.Any(Function(x) x.FicherosColegiados.Any(Function(y) y.FechaEnvio IsNot Nothing)) Then
                        Cancelar = True
                        DXMessageBox.Show("No se puede eliminar un trabajo que ya tiene un documento ya enviado al SOLDEREL", "Atención")
                    End If
                    If Not Cancelar Then
                        Dim lisDocs2 As List(Of bdCOASVD.Documentos) = Tr.Documentos.ToList
                        If lisDocs2.Any(Function(x) StringExtensions.NothingAVacio(x.ReferenciaPagoAnticipado) <> "") Then
                            Cancelar = True
                            DXMessageBox.Show("No se puede eliminar un trabajo con referencia de pago asignada. Quítela primero", "Atención")
                        End If
                    End If
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Deletes the grid's current document. The row is re-read through a separate context, and the
    ''' same sent-file and payment-reference checks run before the user is asked to confirm. Then
    ''' any open panels for that document are closed, the row is deleted, and both this view and the
    ''' related applications are refreshed.
    ''' </summary>
    Private Sub EliminarDocumento_Click(sender As Object, e As RoutedEventArgs)
        Dim ce As bdCOASVD.Documentos
        ce = CType(gcDocumentos.CurrentItem, bdCOASVD.Documentos)
        If ce Is Nothing Then
            DXMessageBox.Show("El documento ya fue eliminado", "Atención")
            Exit Sub
        End If
        Dim eliminarBd As bdCOASVD.COASVDEntities
        eliminarBd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Using eliminarBd
            Dim doc As bdCOASVD.Documentos
            ' First throws if another session already removed the row, because the key comes from
            ' the grid's possibly outdated item.
            doc = (From x In eliminarBd.Documentos Where x.idDocumento = ce.idDocumento).First

            If doc.FicherosColegiados.Any(Function(y) y.FechaEnvio IsNot Nothing) Then
                DXMessageBox.Show("No se puede eliminar un documento ya enviado al SOLDEREL", "Atención")
                Exit Sub
            ElseIf StringExtensions.NothingAVacio(doc.ReferenciaPagoAnticipado) <> "" Then
                DXMessageBox.Show("No se puede eliminar un trabajo con referencia de pago asignada. Quítela primero", "Atención")
                Exit Sub
            End If
            If DXMessageBox.Show("¿Está seguro de querer eliminar el Documento?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Dim NombrePanel = ""
                ' A row without TiposDocumentos uses class value 0. The panel tag is a
                ' class-specific prefix plus the document id; an encargo with id 57, for example,
                ' gives "ucComEncargo.57".
                Select Case CType(If(ce.TiposDocumentos Is Nothing, 0, ce.TiposDocumentos.Clase), bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum)

                    Case bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.ComunicacionEncargo
                        NombrePanel = "ucComEncargo." & ce.idDocumento.ToString
                    Case bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.SolicitudRegistro
                        NombrePanel = "ucSolRegistro." & ce.idDocumento.ToString
                    Case bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.DocumentoDesglosado
                        NombrePanel = "DocumentoDesglosado." & ce.idDocumento.ToString
                    Case bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.CFO, bdCOASVD.TiposDocumentos.ClaseTipoDocumentoEnum.DevolucionCFO
                        NombrePanel = "DocumentoCFO." & ce.idDocumento.ToString
                    Case Else
                        NombrePanel = "ucDocumento." & ce.idDocumento.ToString
                End Select
                Dim ListaCop = From p In apCL.GrupoDocumentos.Items Select CType(p, DocumentPanel)
                Dim ListaPanels = ListaCop.Where(Function(p) p.Tag = NombrePanel).ToList
                ' ListaPanels is a ToList snapshot, so removing panels from GrupoDocumentos inside
                ' the loop does not disturb the enumeration.
                For Each doc2 In ListaPanels
                    apCL.GrupoDocumentos.Remove(doc2)
                Next
                Dim CampoIdIPanelContent = ""
                ' The deletion goes through eliminarBd's own copy of the row, not the grid's ce.
                ' RefrescaUC is then called so this view reloads its data.
                eliminarBd.Documentos.DeleteObject(doc)
                eliminarBd.SaveChanges()
                apCL.RefrescaUC(True, False)
                Dim gr As LayoutGroup
                gr = apCL.GrupoDocumentos.Parent
                ' Passes the parent layout group and this panel's Tag to the shared refresh helper
                ' so related open applications are refreshed as well.
                tsWPF.Comun.RefrescaAplicaciones(gr, Nothing, apCL.DocPanel.Tag, Nothing)
            End If
        End Using
    End Sub

End Class
