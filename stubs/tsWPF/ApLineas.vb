' Stand-in for the maker's WPF framework tsWPF: the host of the list screens.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports tsl5.Datos

Namespace tsWPF

    ''' <summary>
    ''' Opens an IApLineas screen in a tab with its toolbar (new, reload, selection of several rows, layout), gives it its
    ''' context and lets it fill its grid; a double click on a row of that grid raises Enlazar.
    ''' </summary>
    Public Class ApLineas

        ''' <summary>Layout callback: Guardar False applies the stored layout of the screen, True stores its current one.</summary>
        Public Delegate Sub Diseño(NombreDiseño As String, Elemento As FrameworkElement, Guardar As Boolean)
        Public Delegate Sub ErrorNoControlado(Aplicacion As ApLineas, ex As Exception)

        ''' <summary>The tab, its toolbar and the list are ready.</summary>
        Public Event Cargado()
        ''' <summary>A cell of the screen's grid (ObtieneRejilla) was double-clicked.</summary>
        Public Event Enlazar(Celda As EditGridCellData, Defecto As Boolean)

        Public ReadOnly Property uc As IApLineas
        Public ReadOnly Property dcfg As DatosConfiguracionCliente
        Public ReadOnly Property dcn As DatosConexionCliente
        Public ReadOnly Property dsc As DatosSesionCliente
        ''' <summary>What the opener passed to tell the screen what to list; it is also the tag of the tab.</summary>
        Public ReadOnly Property OtrosParametros As String
        Public ReadOnly Property GrupoDocumentos As DocumentGroup
        Public ReadOnly Property ContenedorL As ContenedorLineas
        Public ReadOnly Property ElementosSeleccionados As ElementosSeleccion

        Private DataContext As Object
        Private Permisos As Permisos
        Private Rejilla As tsGridControl
        Private ReadOnly _Diseño As Diseño
        Private ReadOnly _ErrorNoControlado As ErrorNoControlado

        Private Sub New(uc As IApLineas, Grupo As DocumentGroup, dcfg As DatosConfiguracionCliente, dcn As DatosConexionCliente, dsc As DatosSesionCliente,
                        OtrosParametros As String, Diseño As Diseño, ErrorNoControlado As ErrorNoControlado)
            Me.uc = uc
            GrupoDocumentos = Grupo
            Me.dcfg = dcfg
            Me.dcn = dcn
            Me.dsc = dsc
            Me.OtrosParametros = OtrosParametros
            _Diseño = Diseño
            _ErrorNoControlado = ErrorNoControlado
        End Sub

        ''' <summary>As the other form, without its fifth argument.</summary>
        Public Shared Sub AbrirUcL(uc As IApLineas, Grupo As DocumentGroup, dcfg As DatosConfiguracionCliente, dcn As DatosConexionCliente, dsc As DatosSesionCliente,
                                   OtrosParametros As String, SoloUno As Boolean, Reservado As Object, Diseño As Diseño, ErrorNoControlado As ErrorNoControlado, Reservado2 As Object)
            AbrirUcL(uc, Grupo, dcfg, dcn, 0, dsc, OtrosParametros, SoloUno, Reservado, Diseño, ErrorNoControlado, Reservado2)
        End Sub

        ''' <summary>
        ''' Opens uc in a new tab of Grupo tagged OtrosParametros. With SoloUno, a tab already open with that tag is
        ''' brought to the front instead. The fifth, ninth and twelfth arguments are not used by this stand-in.
        ''' </summary>
        Public Shared Sub AbrirUcL(uc As IApLineas, Grupo As DocumentGroup, dcfg As DatosConfiguracionCliente, dcn As DatosConexionCliente, Reservado As Integer,
                                   dsc As DatosSesionCliente, OtrosParametros As String, Optional SoloUno As Boolean = True, Optional Reservado2 As Object = Nothing,
                                   Optional Diseño As Diseño = Nothing, Optional ErrorNoControlado As ErrorNoControlado = Nothing, Optional Reservado3 As Object = Nothing)
            If SoloUno Then
                Dim p = Comun.PanelConTag(Grupo, OtrosParametros)
                If p IsNot Nothing Then
                    Comun.Activa(Grupo, p)
                    Return
                End If
            End If
            Dim ap As New ApLineas(uc, Grupo, dcfg, dcn, dsc, OtrosParametros, Diseño, ErrorNoControlado)
            ap.Ejecuta(AddressOf ap.Abre)
        End Sub

        Private Sub Abre()
            uc.EstableceApLin(Me)
            Permisos = uc.ObtienePermisos()
            If Not Permisos.Consultar Then Throw New InvalidOperationException("No tiene permiso para consultar " & uc.Titulo & ".")
            uc.ObtieneContexto(dcn)
            Rejilla = uc.ObtieneRejilla()
            _ElementosSeleccionados = New ElementosSeleccion(Rejilla, uc.ObtieneCampoIndice)
            _ContenedorL = New ContenedorLineas(Me)
            Dim panel = Comun.AbrePanel(GrupoDocumentos, OtrosParametros, uc.Titulo, ContenedorL)
            Try
                If Rejilla IsNot Nothing Then AddHandler Rejilla.CeldaActivada, Sub(c) Ejecuta(Sub() RaiseEvent Enlazar(c, True))
                uc.EstableceDataContext(DataContext, False)
                _Diseño?.Invoke(NombreDiseño, CType(uc, FrameworkElement), False)
                RaiseEvent Cargado()
            Catch
                GrupoDocumentos.Remove(panel)
                Throw
            End Try
        End Sub

        Private ReadOnly Property NombreDiseño As String
            Get
                Return uc.GetType.Name & If(String.IsNullOrEmpty(OtrosParametros), "", "." & OtrosParametros)
            End Get
        End Property

        ''' <summary>Lists again: from a new context, or from the same one; BackGround is handed to the screen.</summary>
        Public Sub RefrescaUC(Optional NuevoContexto As Boolean = True, Optional BackGround As Boolean = False)
            If NuevoContexto Then uc.ObtieneContexto(dcn)
            uc.EstableceDataContext(DataContext, BackGround)
        End Sub

        ''' <summary>Runs a step; an error is shown and passed to the ErrorNoControlado callback.</summary>
        Private Sub Ejecuta(Paso As Action)
            Try
                Paso()
            Catch ex As Exception
                DXMessageBox.Show(ex.Message, "Error")
                _ErrorNoControlado?.Invoke(Me, ex)
            End Try
        End Sub

        ''' <summary>Wires the toolbar of the tab.</summary>
        Friend Sub Botones(c As ContenedorLineas)
            AddHandler c.btNuevo.ItemClick, Sub() Ejecuta(AddressOf uc.Nuevo)
            AddHandler c.btActualizar.ItemClick, Sub() Ejecuta(Sub() RefrescaUC(True, False))
            AddHandler c.btSeleccionar.ItemClick, Sub() Ejecuta(Sub() CType(Rejilla.View, TableView).ShowCheckboxSelectorColumn = c.btSeleccionar.IsChecked.GetValueOrDefault)
            AddHandler c.MenuDiseño.ItemClick, Sub() Ejecuta(Sub() _Diseño(NombreDiseño, CType(uc, FrameworkElement), True))
            c.btNuevo.IsEnabled = Permisos.Nuevos
            c.btSeleccionar.IsEnabled = Rejilla IsNot Nothing AndAlso TypeOf Rejilla.View Is TableView
            c.MenuDiseño.IsEnabled = _Diseño IsNot Nothing AndAlso Permisos.Otros
        End Sub

    End Class

End Namespace
