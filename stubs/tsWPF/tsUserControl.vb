' Stand-in for the maker's WPF framework tsWPF: the base of the free-form record screens, which open themselves in a tab.
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports EstadosAplicacion = tsWPF.Comun.EstadosAplicacion

Namespace tsWPF

    ''' <summary>
    ''' A record screen that builds its own record: ObtieneBD gives the context, EstableceDCPrincipal loads or builds
    ''' the record and says whether it is new. AbreAplicacionEnPestaña shows it in a tab with a toolbar (new, save,
    ''' delete, reload, layout); Guardar saves the record through that context.
    ''' </summary>
    Public MustInherit Class tsUserControl
        Inherits UserControl

        ''' <summary>Layout callback: Guardar False applies the stored layout of the screen, True stores its current one.</summary>
        Public Delegate Sub Diseño(NombreDiseño As String, Elemento As FrameworkElement, Guardar As Boolean)
        Public Delegate Sub ErrorNoControlado(Aplicacion As tsUserControl, ex As Exception)

        ''' <summary>Before a save (EliminacionManual 0) or a delete (EliminacionManual 1); Cancelar stops it.</summary>
        Public Event AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer)
        Public Event DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer)
        Public Event EstadoCambiado(EstadoAnterior As EstadosAplicacion, EstadoNuevo As EstadosAplicacion)
        ''' <summary>A cell of a grid of the screen was double-clicked.</summary>
        Public Event Enlazar(Celda As EditGridCellData, Defecto As Boolean)
        ''' <summary>The tab and its toolbar exist; raised before the first EstadoCambiado.</summary>
        Public Event ContenedorAplicacionEstablecido()

        Public ReadOnly Property Estado As EstadosAplicacion
        Public ReadOnly Property docpanel As DocumentPanel
        Public ReadOnly Property ContenedorAplicacion As ContenedorAplicacion

        Private Contexto As ObjectContext
        Private Grupo As DocumentGroup
        Private Permisos As Permisos
        Private _Diseño As Diseño
        Private _ErrorNoControlado As ErrorNoControlado
        Private ReadOnly Edicion As New EdicionPantalla

#Region " What each screen gives"

        ''' <summary>Tag of the tab, which tells the record shown (e.g. "Type.Nuevo", "Type.id").</summary>
        Public MustOverride ReadOnly Property idRegistroAplicacionActual As String

        Public MustOverride ReadOnly Property DescripcionRegistro As String

        ''' <summary>Set of the context where a new record is added.</summary>
        Public MustOverride ReadOnly Property NombreTablaBase As String

        ''' <summary>The context of the screen; called before each EstableceDCPrincipal that needs a new one.</summary>
        Public MustOverride Function ObtieneBD() As Object

        ''' <summary>Loads (or, FuerzaNuevo or nothing to load, builds) the record, sets DataContext and returns its state.</summary>
        Public MustOverride Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion

        ''' <summary>Fills what the screen shows besides the record.</summary>
        Public MustOverride Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        ''' <summary>Sets docpanel.Caption.</summary>
        Public MustOverride Sub EstableceTitulo()

        ''' <summary>Called once the screen is loaded in its tab.</summary>
        Public MustOverride Sub Cargado()

        Public MustOverride Function ObtienePermisos() As Permisos

#End Region

        ''' <summary>
        ''' Loads the record and shows the screen in a new tab of Grupo tagged idRegistroAplicacionActual. With
        ''' SoloUnNuevo, a tab already open with that tag is brought to the front instead. The second argument is not
        ''' used by this stand-in; OtrosParametros is not needed by the screens, which get their record when built.
        ''' </summary>
        Public Sub AbreAplicacionEnPestaña(Grupo As DocumentGroup, Reservado As Object, Diseño As Diseño, ErrorNoControlado As ErrorNoControlado,
                                          OtrosParametros As String, Optional SoloUnNuevo As Boolean = True)
            Me.Grupo = Grupo
            _Diseño = Diseño
            _ErrorNoControlado = ErrorNoControlado
            Ejecuta(Sub()
                        Permisos = ObtienePermisos()
                        If Not Permisos.Consultar Then Throw New InvalidOperationException("No tiene permiso para consultar " & DescripcionRegistro & ".")
                        Contexto = CType(ObtieneBD(), ObjectContext)
                        _Estado = EstableceDCPrincipal(False, False, False)
                        If SoloUnNuevo Then
                            Dim p = Comun.PanelConTag(Grupo, idRegistroAplicacionActual)
                            If p IsNot Nothing Then
                                Comun.Activa(Grupo, p)
                                Return
                            End If
                        End If
                        _ContenedorAplicacion = New ContenedorAplicacion(Me)
                        _docpanel = Comun.AbrePanel(Grupo, idRegistroAplicacionActual, DescripcionRegistro, ContenedorAplicacion)
                        Try
                            EstableceTitulo()
                            RaiseEvent ContenedorAplicacionEstablecido()
                            EstableceDataContextSecundarios(False)
                            EdicionPantalla.EnganchaRejillas(Me, Sub(c) Ejecuta(Sub() RaiseEvent Enlazar(c, True)))
                            _Diseño?.Invoke([GetType].Name, Me, False)
                            Cargado()
                            RestableceEdicion()
                            RaiseEvent EstadoCambiado(Estado, Estado)
                        Catch
                            Grupo.Remove(docpanel)
                            Throw
                        End Try
                    End Sub)
        End Sub

        ''' <summary>Reloads the record: from a new context (dropping unsaved changes) or from the same one.</summary>
        Public Sub RefrescaUC(Optional NuevoContexto As Boolean = True, Optional BackGround As Boolean = False)
            Dim anterior = Estado
            If NuevoContexto Then Contexto = CType(ObtieneBD(), ObjectContext)
            Dim registro = DataContext
            DataContext = Nothing
            _Estado = EstableceDCPrincipal(BackGround, False, True)
            If DataContext Is Nothing Then DataContext = registro
            EstableceDataContextSecundarios(BackGround)
            RestableceEdicion()
            RaiseEvent EstadoCambiado(anterior, Estado)
            ActualizaPestaña()
        End Sub

        Private Sub ActualizaPestaña()
            docpanel.Tag = idRegistroAplicacionActual
            EstableceTitulo()
        End Sub

        ''' <summary>Makes every field read-only; IncluirBotones also disables save and delete.</summary>
        Public Sub EstableceSoloLectura(Optional IncluirBotones As Boolean = False)
            Edicion.SoloLectura(Me)
            If IncluirBotones Then
                ContenedorAplicacion.btGuardar.IsEnabled = False
                ContenedorAplicacion.btEliminar.IsEnabled = False
            End If
        End Sub

        Private Sub RestableceEdicion()
            Edicion.Editable()
            ContenedorAplicacion.btGuardar.IsEnabled = If(Estado = EstadosAplicacion.Nuevo, Permisos.Nuevos, Permisos.Modificar)
            ContenedorAplicacion.btEliminar.IsEnabled = Permisos.Eliminar
        End Sub

        ''' <summary>
        ''' Saves the record (DataContext) through the context of ObtieneBD: AntesGuardar may cancel, a new record is
        ''' added to the NombreTablaBase set, SaveChanges, DespuesGuardar (with OpcionGuardado). A new record becomes a
        ''' stored one (EstadoCambiado); RefrescarEstado raises EstadoCambiado for a stored one too. Validar first runs
        ''' the validation of every editor of the screen. Returns True when nothing was saved.
        ''' </summary>
        Public Function Guardar(Optional sender As Object = Nothing, Optional e As ItemClickEventArgs = Nothing, Optional Validar As Boolean = True,
                                Optional RefrescarEstado As Boolean = False, Optional OpcionGuardado As Integer = 0) As Boolean
            Try
                If Validar AndAlso Comun.Descendientes(Of BaseEdit)(Me).Where(Function(x) Not x.DoValidate).ToList.Count > 0 Then
                    DXMessageBox.Show("Hay campos con valores no válidos.", "No se ha guardado")
                    Return True
                End If
                Dim Cancelar As Boolean
                Dim MensajesError As New Hashtable
                RaiseEvent AntesGuardar(sender, e, Cancelar, MensajesError, 0)
                If Cancelar Then
                    If MensajesError IsNot Nothing AndAlso MensajesError.Count > 0 Then
                        DXMessageBox.Show(String.Join(vbCrLf, MensajesError.Values.Cast(Of Object)), "No se ha guardado")
                    End If
                    Return True
                End If
                If Estado = EstadosAplicacion.Nuevo Then Contexto.AddObject(NombreTablaBase, DataContext)
                Contexto.SaveChanges()
            Catch ex As Exception
                DXMessageBox.Show(ex.Message, "No se ha guardado")
                _ErrorNoControlado?.Invoke(Me, ex)
                Return True
            End Try
            RaiseEvent DespuesGuardar(sender, e, OpcionGuardado)
            Dim anterior = Estado
            If Estado = EstadosAplicacion.Nuevo Then _Estado = EstadosAplicacion.Modificado
            If anterior <> Estado OrElse RefrescarEstado Then
                RestableceEdicion()
                RaiseEvent EstadoCambiado(anterior, Estado)
            End If
            ActualizaPestaña()
            Return False
        End Function

        ''' <summary>Toolbar delete: asks, AntesGuardar (EliminacionManual 1) may cancel, DeleteObject and SaveChanges, closes the tab.</summary>
        Private Sub Eliminar(sender As Object, e As ItemClickEventArgs)
            If DXMessageBox.Show("¿Está seguro de querer eliminar " & docpanel.Caption.ToString & "?", "Atención", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Return
            Dim Cancelar As Boolean
            Dim MensajesError As New Hashtable
            RaiseEvent AntesGuardar(sender, e, Cancelar, MensajesError, 1)
            If Cancelar Then Return
            If Estado <> EstadosAplicacion.Nuevo Then
                Contexto.DeleteObject(DataContext)
                Contexto.SaveChanges()
            End If
            Grupo.Remove(docpanel)
        End Sub

        ''' <summary>Toolbar new: the same tab goes on to a new record, from a new context.</summary>
        Private Sub Nuevo()
            Dim anterior = Estado
            Contexto = CType(ObtieneBD(), ObjectContext)
            _Estado = EstableceDCPrincipal(False, True, False)
            EstableceDataContextSecundarios(False)
            RestableceEdicion()
            RaiseEvent EstadoCambiado(anterior, Estado)
            ActualizaPestaña()
        End Sub

        Private Sub Ejecuta(Paso As Action)
            Try
                Paso()
            Catch ex As Exception
                DXMessageBox.Show(ex.Message, "Error")
                _ErrorNoControlado?.Invoke(Me, ex)
            End Try
        End Sub

        ''' <summary>Wires the toolbar of the tab.</summary>
        Friend Sub Botones(c As ContenedorAplicacion)
            AddHandler c.btNuevo.ItemClick, Sub() Ejecuta(AddressOf Nuevo)
            AddHandler c.btGuardar.ItemClick, Sub(s, e) Ejecuta(Sub() Guardar(s, e))
            AddHandler c.btEliminar.ItemClick, Sub(s, e) Ejecuta(Sub() Eliminar(s, e))
            AddHandler c.btRefrescar.ItemClick, Sub() Ejecuta(Sub() RefrescaUC(True, False))
            AddHandler c.MenuDiseño.ItemClick, Sub() Ejecuta(Sub() _Diseño([GetType].Name, Me, True))
            c.btNuevo.IsEnabled = Permisos.Nuevos
            c.MenuDiseño.IsEnabled = _Diseño IsNot Nothing AndAlso Permisos.Otros
        End Sub

    End Class

End Namespace
