' Stand-in for the maker's WPF framework tsWPF: the host of the header/detail screens (one record per tab).
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Data
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraEditors.DXErrorProvider
Imports tsl5.Datos

Namespace tsWPF

    ''' <summary>
    ''' Opens an IApCabLin screen in a tab with its toolbar (new, save, delete, reload, layout, its actions), loads its record
    ''' through the context the screen gives, checks its fields, and saves or deletes the record.
    ''' </summary>
    Public Class ApCabLin

        ''' <summary>Layout callback: Guardar False applies the stored layout of the screen, True stores its current one.</summary>
        Public Delegate Sub Diseño(NombreDiseño As String, Elemento As FrameworkElement, Guardar As Boolean)
        Public Delegate Sub ErrorNoControlado(Aplicacion As ApCabLin, ex As Exception)

        ''' <summary>An editor of a field (see Comun.Campo) has written its value into the record.</summary>
        Public Event CampoActualizado(sender As Object, e As DataTransferEventArgs)
        ''' <summary>The tab, its toolbar and the record are ready; raised before the first EstadoCambiado.</summary>
        Public Event Cargado()
        ''' <summary>A cell of a grid of the screen was double-clicked.</summary>
        Public Event Enlazar(Celda As EditGridCellData, Defecto As Boolean)
        Public Event EstadoCambiado(EstadoAnterior As EstadosCablin, EstadoNuevo As EstadosCablin)
        ''' <summary>An editor of a field validates its value: set ev (or e.IsValid False) to refuse it, ValorOriginalCambiado to correct it.</summary>
        Public Event ValidarControl(sender As Object, e As ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object)
        Public Event AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable)
        Public Event DespuesGuardar(sender As Object, e As ItemClickEventArgs, Cancelar As Boolean)
        Public Event AntesEliminar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable)
        ''' <summary>An action of the screen was chosen on the toolbar (the program's appSettings "Acciones." + screen type: "id=text;id=text").</summary>
        Public Event EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer)

        Public ReadOnly Property uc As IApCabLin
        Public ReadOnly Property dcfg As DatosConfiguracionCliente
        Public ReadOnly Property dcn As DatosConexionCliente
        Public ReadOnly Property dsc As DatosSesionCliente
        Public ReadOnly Property OtrosParametros As String
        Public ReadOnly Property GrupoDocumentos As DocumentGroup
        Public ReadOnly Property DocPanel As DocumentPanel
        Public ReadOnly Property ContenedorCL As ContenedorCabLin
        Public ReadOnly Property Estado As EstadosCablin
        Public ReadOnly Property ErroresValidacion As New ErroresValidacion
        ''' <summary>The record shown (the entity that ObtieneDataContext returned).</summary>
        Public Property DataContext As Object

        ''' <summary>Set when another tab changed data this one shows: the tab reloads when it is next shown.</summary>
        Public Property Refrescar As Boolean

        Private Permisos As Permisos
        Private Contexto As ObjectContext
        Private ReadOnly Padres As String()
        Private ReadOnly _Diseño As Diseño
        Private ReadOnly _ErrorNoControlado As ErrorNoControlado
        Private ReadOnly Edicion As New EdicionPantalla

        Private Sub New(uc As IApCabLin, Grupo As DocumentGroup, Padres As String(), dcfg As DatosConfiguracionCliente, dcn As DatosConexionCliente,
                        dsc As DatosSesionCliente, OtrosParametros As String, Diseño As Diseño, ErrorNoControlado As ErrorNoControlado)
            Me.uc = uc
            GrupoDocumentos = Grupo
            Me.Padres = If(Padres, {})
            Me.dcfg = dcfg
            Me.dcn = dcn
            Me.dsc = dsc
            Me.OtrosParametros = OtrosParametros
            _Diseño = Diseño
            _ErrorNoControlado = ErrorNoControlado
        End Sub

        ''' <summary>
        ''' Opens uc in a new tab of Grupo on the record whose CampoIndice is ValorCampoIndice (Nothing: a new record).
        ''' With SoloUno, a tab already open on the same record (same tag) is brought to the front instead. Padres are
        ''' the tags of the tabs that show this record too: they reload after it is saved or deleted. The sixth and
        ''' eleventh arguments are not used by this stand-in.
        ''' </summary>
        Public Shared Sub AbrirUcCL(uc As IApCabLin, Grupo As DocumentGroup, Padres As String(), dcfg As DatosConfiguracionCliente, dcn As DatosConexionCliente,
                                    Reservado As Integer, dsc As DatosSesionCliente, OtrosParametros As String, ValorCampoIndice As Object, SoloUno As Boolean,
                                    Reservado2 As Object, Diseño As Diseño, ErrorNoControlado As ErrorNoControlado)
            If SoloUno Then
                Dim p = Comun.PanelConTag(Grupo, Etiqueta(uc, ValorCampoIndice))
                If p IsNot Nothing Then
                    Comun.Activa(Grupo, p)
                    Return
                End If
            End If
            Dim ap As New ApCabLin(uc, Grupo, Padres, dcfg, dcn, dsc, OtrosParametros, Diseño, ErrorNoControlado)
            ap.Ejecuta(Sub() ap.Abre(ValorCampoIndice))
        End Sub

        ''' <summary>Tag of the tab: "Type.Titulo.NUEVO" for a new record, "Type.key" for a stored one.</summary>
        Private Shared Function Etiqueta(uc As IApCabLin, Clave As Object) As String
            Return uc.GetType.Name & "." & If(Clave Is Nothing, uc.Titulo & ".NUEVO", Clave.ToString)
        End Function

        Private Sub Abre(Clave As Object)
            uc.EstableceApCabLin(Me)
            Permisos = uc.ObtienePermisos()
            If Not Permisos.Consultar Then Throw New InvalidOperationException("No tiene permiso para consultar " & uc.Titulo & ".")
            Dim pantalla = CType(uc, FrameworkElement)
            _ContenedorCL = New ContenedorCabLin(Me)
            _DocPanel = Comun.AbrePanel(GrupoDocumentos, Etiqueta(uc, Clave), uc.Titulo, ContenedorCL)
            Try
                AddHandler ContenedorCL.IsVisibleChanged, Sub()
                                                              If ContenedorCL.IsVisible AndAlso Refrescar Then Ejecuta(Sub() RefrescaUC(True, False))
                                                          End Sub
                _Estado = If(Clave Is Nothing, EstadosCablin.Nuevo, EstadosCablin.Consulta)
                Carga(Clave, True, False)
                Edicion.EnganchaCampos(pantalla, AddressOf Valida, AddressOf CampoEscrito)
                EdicionPantalla.EnganchaRejillas(pantalla, Sub(c) Ejecuta(Sub() RaiseEvent Enlazar(c, True)))
                _Diseño?.Invoke(uc.GetType.Name, pantalla, False)
                RaiseEvent Cargado()
                RestableceEdicion()
                RaiseEvent EstadoCambiado(Estado, Estado)
                ActualizaPestaña()
            Catch
                GrupoDocumentos.Remove(DocPanel)
                Throw
            End Try
        End Sub

        ''' <summary>Gets the record with this key (a new context first, if asked) and shows it.</summary>
        Private Sub Carga(Clave As Object, NuevoContexto As Boolean, BackGround As Boolean)
            If NuevoContexto Then
                Contexto = uc.ObtieneContexto(dcn)
                uc.EstableceOrigenDatosAuxiliares(BackGround)
            End If
            DataContext = uc.ObtieneDataContext(Clave, BackGround)
            Dim pantalla = CType(uc, FrameworkElement)
            pantalla.DataContext = Nothing
            pantalla.DataContext = DataContext
            ErroresValidacion.Clear()
        End Sub

        ''' <summary>Key of the record shown, or Nothing while it is new.</summary>
        Private Function ClaveActual() As Object
            If Estado = EstadosCablin.Nuevo OrElse DataContext Is Nothing Then Return Nothing
            Return Comun.Valor(DataContext, uc.CampoIndice)
        End Function

        Private Sub ActualizaPestaña()
            DocPanel.Tag = Etiqueta(uc, ClaveActual)
            DocPanel.Caption = If(Estado = EstadosCablin.Nuevo, uc.Titulo, uc.Titulo & ": " & uc.ObtieneTituloPestaña())
        End Sub

        ''' <summary>Reloads the record shown: from a new context (dropping unsaved changes) or from the same one.</summary>
        Public Sub RefrescaUC(Optional NuevoContexto As Boolean = True, Optional BackGround As Boolean = False)
            Refrescar = False
            Carga(ClaveActual, NuevoContexto, BackGround)
            RestableceEdicion()
            RaiseEvent EstadoCambiado(Estado, Estado)
            ActualizaPestaña()
        End Sub

        ''' <summary>Makes every field of the screen read-only (the toolbar is left as it is).</summary>
        Public Sub EstableceSoloLectura()
            Edicion.SoloLectura(CType(uc, FrameworkElement))
        End Sub

        ''' <summary>Makes the fields editable again and the toolbar follow the permissions.</summary>
        Private Sub RestableceEdicion()
            Edicion.Editable()
            ContenedorCL.btGuardar.IsEnabled = If(Estado = EstadosCablin.Nuevo, Permisos.Nuevos, Permisos.Modificar)
            ContenedorCL.btEliminar.IsEnabled = Permisos.Eliminar
        End Sub

        ''' <summary>Sets the state; HabilitarEdicion also makes the screen editable again. EstadoCambiado is raised only if the state changes.</summary>
        Public Sub CambiarEstado(EstadoAnterior As EstadosCablin, EstadoNuevo As EstadosCablin, HabilitarEdicion As Boolean)
            Dim actual = Estado
            _Estado = EstadoNuevo
            If HabilitarEdicion Then RestableceEdicion()
            If EstadoNuevo <> actual Then RaiseEvent EstadoCambiado(actual, EstadoNuevo)
        End Sub

        ''' <summary>
        ''' Saves the record through the screen's context: the fields are checked again (Validar), AntesGuardar may
        ''' cancel, a new record is added to the NombreTablaBase set, SaveChanges, DespuesGuardar. A new record becomes
        ''' a stored one (EstadoCambiado); RefrescarEstado raises EstadoCambiado for a stored one too, so the screen
        ''' applies its rules to what was just saved. Returns True when nothing was saved.
        ''' </summary>
        Public Function Guardar(Optional sender As Object = Nothing, Optional e As ItemClickEventArgs = Nothing, Optional Validar As Boolean = True, Optional RefrescarEstado As Boolean = False) As Boolean
            Try
                If Validar Then Edicion.ValidaCampos()
                Dim MensajesError As New Hashtable
                For Each er In ErroresValidacion.Where(Function(x) x.Tipo = ErrorType.Critical)
                    MensajesError(MensajesError.Count) = er.Mensaje
                Next
                Dim Cancelar = MensajesError.Count > 0
                If Not Cancelar Then RaiseEvent AntesGuardar(sender, e, Cancelar, MensajesError)
                If Cancelar Then
                    If MensajesError IsNot Nothing AndAlso MensajesError.Count > 0 Then
                        DXMessageBox.Show(String.Join(vbCrLf, MensajesError.Values.Cast(Of Object)), "No se ha guardado")
                    End If
                    Return True
                End If
                If Estado = EstadosCablin.Nuevo Then Contexto.AddObject(uc.NombreTablaBase, DataContext)
                Contexto.SaveChanges()
            Catch ex As Exception
                DXMessageBox.Show(ex.Message, "No se ha guardado")
                _ErrorNoControlado?.Invoke(Me, ex)
                Return True
            End Try
            RaiseEvent DespuesGuardar(sender, e, False)
            If Estado = EstadosCablin.Nuevo Then
                CambiarEstado(Estado, EstadosCablin.Consulta, True)
            ElseIf RefrescarEstado Then
                RestableceEdicion()
                RaiseEvent EstadoCambiado(Estado, Estado)
            End If
            ActualizaPestaña()
            Comun.MarcaPadres(GrupoDocumentos, Padres)
            Return False
        End Function

        ''' <summary>Toolbar delete: asks, AntesEliminar may cancel, DeleteObject and SaveChanges (a new record is just dropped), closes the tab.</summary>
        Private Sub Eliminar(sender As Object, e As ItemClickEventArgs)
            If DXMessageBox.Show("¿Está seguro de querer eliminar " & DocPanel.Caption.ToString & "?", "Atención", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Return
            Dim Cancelar As Boolean
            Dim MensajesError As New Hashtable
            RaiseEvent AntesEliminar(sender, e, Cancelar, MensajesError)
            If Cancelar Then
                If MensajesError IsNot Nothing AndAlso MensajesError.Count > 0 Then
                    DXMessageBox.Show(String.Join(vbCrLf, MensajesError.Values.Cast(Of Object)), "No se ha eliminado")
                End If
                Return
            End If
            If Estado <> EstadosCablin.Nuevo Then
                Contexto.DeleteObject(DataContext)
                Contexto.SaveChanges()
            End If
            GrupoDocumentos.Remove(DocPanel)
            Comun.MarcaPadres(GrupoDocumentos, Padres)
        End Sub

        ''' <summary>Toolbar new: the same tab goes on to a new record, from a new context.</summary>
        Private Sub Nuevo()
            Dim anterior = Estado
            _Estado = EstadosCablin.Nuevo
            Carga(Nothing, True, False)
            RestableceEdicion()
            RaiseEvent EstadoCambiado(anterior, Estado)
            ActualizaPestaña()
        End Sub

        Private Sub GuardaDiseño()
            _Diseño(uc.GetType.Name, CType(uc, FrameworkElement), True)
        End Sub

        ''' <summary>Raises ValidarControl for an editor of a field and keeps its result in ErroresValidacion.</summary>
        Private Sub Valida(sender As Object, e As ValidationEventArgs)
            Dim editor = CType(sender, BaseEdit)
            Dim campo = Comun.Campo(editor).NombreCampo
            Dim ev As ErrorValidacion = Nothing
            Dim corregido As Object = Nothing
            Try
                RaiseEvent ValidarControl(editor, e, ev, corregido)
            Catch ex As Exception
                ev = New ErrorValidacion(campo, editor, ex.Message, e.Value, ErrorType.Critical)
            End Try
            ErroresValidacion.EliminaError(campo)
            If ev Is Nothing AndAlso Not e.IsValid Then ev = New ErrorValidacion(campo, editor, If(e.ErrorContent, "Valor no válido").ToString, e.Value, e.ErrorType)
            If ev IsNot Nothing Then
                If ev.NombreCampo Is Nothing Then ev.NombreCampo = campo
                ErroresValidacion.Add(ev)
                e.IsValid = False
                e.ErrorContent = ev.Mensaje
            End If
            If corregido IsNot Nothing Then
                editor.Dispatcher.BeginInvoke(Sub() editor.EditValue = corregido)
            ElseIf e.IsValid Then
                ' The accepted value is written again, so CampoActualizado also sees what the validation set.
                BindingOperations.GetBindingExpression(editor, BaseEdit.EditValueProperty)?.UpdateSource()
            End If
        End Sub

        Private Sub CampoEscrito(editor As FrameworkElement, e As DataTransferEventArgs)
            RaiseEvent CampoActualizado(editor, e)
        End Sub

        ''' <summary>Runs a step; an error is shown and passed to the ErrorNoControlado callback.</summary>
        Friend Sub Ejecuta(Paso As Action)
            Try
                Paso()
            Catch ex As Exception
                DXMessageBox.Show(ex.Message, "Error")
                _ErrorNoControlado?.Invoke(Me, ex)
            End Try
        End Sub

        ''' <summary>Wires the toolbar of the tab.</summary>
        Friend Sub Botones(c As ContenedorCabLin)
            AddHandler c.btNuevo.ItemClick, Sub(s, e) Ejecuta(AddressOf Nuevo)
            AddHandler c.btGuardar.ItemClick, Sub(s, e) Ejecuta(Sub() Guardar(s, e))
            AddHandler c.btEliminar.ItemClick, Sub(s, e) Ejecuta(Sub() Eliminar(s, e))
            AddHandler c.btRefrescar.ItemClick, Sub(s, e) Ejecuta(Sub() RefrescaUC(True, False))
            AddHandler c.MenuDiseño.ItemClick, Sub(s, e) Ejecuta(AddressOf GuardaDiseño)
            c.btNuevo.IsEnabled = Permisos.Nuevos
            c.MenuDiseño.IsEnabled = _Diseño IsNot Nothing AndAlso Permisos.Otros
            Dim acciones = Configuration.ConfigurationManager.AppSettings("Acciones." & uc.GetType.Name)
            If acciones Is Nothing Then Return
            Dim barra As New Bar With {.Caption = "Acciones"}
            c.BarraBotones.Bars.Add(barra)
            For Each a In acciones.Split(";"c).Select(Function(x) x.Split({"="c}, 2))
                Dim id = CInt(a(0)), bt As New BarButtonItem
                Barras.Enlaza(c.BarraBotones, barra, bt, "Accion" & id, a(1))
                AddHandler bt.ItemClick, Sub(s, e) Ejecuta(Sub() RaiseEvent EjecutarAccion(s, e, id))
            Next
        End Sub

    End Class

End Namespace
