' Stand-in for the maker's WPF framework tsWPF: the tab contents (a toolbar over the hosted screen) and their field handling.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid

Namespace tsWPF

    ''' <summary>Tab of a list screen: toolbar (new, reload, work on the marked rows; layout) over the screen.</summary>
    Public Class ContenedorLineas
        Inherits UserControl

        Public ReadOnly Property apLinea As ApLineas
        Public ReadOnly Property BarraBotones As New BarManager
        Public ReadOnly Property btSeleccionar As New BarCheckItem
        Public ReadOnly Property ilNuevo As BarButtonItemLink
        Public ReadOnly Property ilActualizar As BarButtonItemLink
        Friend ReadOnly btNuevo As New BarButtonItem
        Friend ReadOnly btActualizar As New BarButtonItem
        Friend ReadOnly MenuDiseño As New BarButtonItem

        Friend Sub New(ap As ApLineas)
            apLinea = ap
            Dim lista As New Bar With {.Caption = "Lista"}
            Dim diseño As New Bar With {.Caption = "Diseño"}
            BarraBotones.Bars.Add(lista)
            BarraBotones.Bars.Add(diseño)
            ilNuevo = Barras.Enlaza(BarraBotones, lista, btNuevo, "Nuevo", "Nuevo")
            ilActualizar = Barras.Enlaza(BarraBotones, lista, btActualizar, "Actualizar", "Actualizar")
            Barras.Enlaza(BarraBotones, lista, btSeleccionar, "Seleccionar", "Seleccionar varios")
            Barras.Enlaza(BarraBotones, diseño, MenuDiseño, "Diseño", "Guardar diseño")
            Barras.Monta(Me, BarraBotones, CType(ap.uc, UIElement))
            ap.Botones(Me)
        End Sub
    End Class

    ''' <summary>Tab of one record: toolbar (new, save, delete, reload; layout) over the screen.</summary>
    Public MustInherit Class ContenedorRegistro
        Inherits UserControl

        Public ReadOnly Property BarraBotones As New BarManager
        Public ReadOnly Property btGuardar As New BarButtonItem
        Public ReadOnly Property btEliminar As New BarButtonItem
        Public ReadOnly Property MenuDiseño As New BarButtonItem
        Public ReadOnly Property ilNuevo As BarButtonItemLink
        Public ReadOnly Property ilDiseño As BarButtonItemLink
        Friend ReadOnly btNuevo As New BarButtonItem
        Friend ReadOnly btRefrescar As New BarButtonItem

        Protected Sub New(pantalla As UIElement)
            Dim registro As New Bar With {.Caption = "Registro"}
            BarraBotones.Bars.Add(registro)
            ilNuevo = Barras.Enlaza(BarraBotones, registro, btNuevo, "Nuevo", "Nuevo")
            Barras.Enlaza(BarraBotones, registro, btGuardar, "Guardar", "Guardar")
            Barras.Enlaza(BarraBotones, registro, btEliminar, "Eliminar", "Eliminar")
            Barras.Enlaza(BarraBotones, registro, btRefrescar, "Refrescar", "Volver a cargar")
            ilDiseño = Barras.Enlaza(BarraBotones, registro, MenuDiseño, "Diseño", "Guardar diseño")
            Barras.Monta(Me, BarraBotones, pantalla)
        End Sub
    End Class

    ''' <summary>Tab of an IApCabLin screen.</summary>
    Public Class ContenedorCabLin
        Inherits ContenedorRegistro

        Public ReadOnly Property Aplicacion As ApCabLin

        Friend Sub New(ap As ApCabLin)
            MyBase.New(CType(ap.uc, UIElement))
            Aplicacion = ap
            ap.Botones(Me)
        End Sub
    End Class

    ''' <summary>Tab of a tsUserControl screen.</summary>
    Public Class ContenedorAplicacion
        Inherits ContenedorRegistro

        Public ReadOnly Property _Aplicacion As tsUserControl

        Friend Sub New(ap As tsUserControl)
            MyBase.New(ap)
            _Aplicacion = ap
            ap.Botones(Me)
        End Sub
    End Class

    Friend Module Barras

        ''' <summary>Adds an item to the bar manager and its link (il + nombre) to the bar.</summary>
        Function Enlaza(gestor As BarManager, barra As Bar, item As BarItem, nombre As String, texto As String) As BarButtonItemLink
            item.Name = "bt" & nombre
            item.Content = texto
            item.Hint = texto
            gestor.Items.Add(item)
            Dim l As New BarButtonItemLink With {.Name = "il" & nombre, .BarItemName = item.Name}
            barra.ItemLinks.Add(l)
            Return l
        End Function

        ''' <summary>Puts the screen under the toolbar; the buttons of its grids (tsGridControl.Botonera) get a bar of their own.</summary>
        Sub Monta(contenedor As UserControl, gestor As BarManager, pantalla As UIElement)
            For Each g In Comun.Descendientes(Of tsGridControl)(pantalla).Where(Function(x) x.Botonera.Count > 0)
                Dim barra As New Bar With {.Caption = g.NombreCampo}
                For Each b In g.Botonera
                    gestor.Items.Add(b)
                    barra.ItemLinks.Add(New BarButtonItemLink With {.Name = "il" & b.Name, .BarItemName = b.Name})
                Next
                gestor.Bars.Add(barra)
            Next
            gestor.Child = pantalla
            contenedor.Content = gestor
        End Sub

    End Module

    ''' <summary>
    ''' The fields of a screen (editors that Comun.Campo describes): their validation and writes go to the host; the
    ''' screen can be made read-only and editable again; double clicks on its grids go to the host.
    ''' </summary>
    Friend Class EdicionPantalla
        Private ReadOnly Campos As New List(Of BaseEdit)
        Private ReadOnly Bloqueados As New List(Of BaseEdit)
        Private ReadOnly Vistas As New List(Of DataViewBase)

        Sub EnganchaCampos(pantalla As FrameworkElement, Valida As ValidationEventHandler, Escrito As Action(Of FrameworkElement, DataTransferEventArgs))
            For Each ed In Comun.Descendientes(Of BaseEdit)(pantalla).Where(Function(x) Comun.Campo(x) IsNot Nothing)
                Campos.Add(ed)
                AddHandler ed.Validate, Valida
                AvisaEscritura(ed)
            Next
            pantalla.AddHandler(Binding.SourceUpdatedEvent, New EventHandler(Of DataTransferEventArgs)(
                Sub(s, e)
                    Dim ed = TryCast(e.TargetObject, BaseEdit)
                    If ed IsNot Nothing AndAlso Campos.Contains(ed) Then Escrito(ed, e)
                End Sub))
        End Sub

        Shared Sub EnganchaRejillas(pantalla As FrameworkElement, Enlace As Action(Of EditGridCellData))
            For Each g In Comun.Descendientes(Of tsGridControl)(pantalla)
                AddHandler g.CeldaActivada, Sub(c) Enlace(c)
            Next
        End Sub

        ''' <summary>A field bound without NotifyOnSourceUpdated is bound again with it, so its writes are seen.</summary>
        Private Shared Sub AvisaEscritura(ed As BaseEdit)
            Dim b = BindingOperations.GetBinding(ed, BaseEdit.EditValueProperty)
            If b Is Nothing OrElse b.NotifyOnSourceUpdated OrElse b.Source IsNot Nothing OrElse b.RelativeSource IsNot Nothing OrElse b.ElementName IsNot Nothing Then Return
            ed.SetBinding(BaseEdit.EditValueProperty, New Binding With {.Path = b.Path, .Mode = b.Mode, .UpdateSourceTrigger = b.UpdateSourceTrigger,
                          .Converter = b.Converter, .ConverterParameter = b.ConverterParameter, .NotifyOnSourceUpdated = True})
        End Sub

        ''' <summary>Validates every field again with its current value.</summary>
        Sub ValidaCampos()
            For Each ed In Campos
                ed.DoValidate()
            Next
        End Sub

        ''' <summary>Makes the editors and the grids of the screen read-only.</summary>
        Sub SoloLectura(pantalla As FrameworkElement)
            For Each ed In Comun.Descendientes(Of BaseEdit)(pantalla).Where(Function(x) Not x.IsReadOnly)
                ed.IsReadOnly = True
                Bloqueados.Add(ed)
            Next
            For Each v In Comun.Descendientes(Of tsGridControl)(pantalla).Select(Function(g) g.View).Where(Function(x) x IsNot Nothing AndAlso x.AllowEditing)
                v.AllowEditing = False
                Vistas.Add(v)
            Next
        End Sub

        ''' <summary>Undoes SoloLectura.</summary>
        Sub Editable()
            For Each ed In Bloqueados
                ed.IsReadOnly = False
            Next
            For Each v In Vistas
                v.AllowEditing = True
            Next
            Bloqueados.Clear()
            Vistas.Clear()
        End Sub
    End Class

    ''' <summary>The rows marked in the grid of a list screen while its multiple selection is on, by their key field.</summary>
    Public Class ElementosSeleccion
        Private ReadOnly Rejilla As tsGridControl
        Private ReadOnly CampoIndice As String

        Friend Sub New(Rejilla As tsGridControl, CampoIndice As String)
            Me.Rejilla = Rejilla
            Me.CampoIndice = CampoIndice
        End Sub

        ''' <summary>True when the row whose key field holds Valor is marked.</summary>
        Public Function GetIsSelected(Valor As Object) As Boolean
            Return Rejilla IsNot Nothing AndAlso Rejilla.SelectedItems.Cast(Of Object).Any(Function(x) Equals(Comun.Valor(x, CampoIndice), Valor))
        End Function
    End Class

End Namespace
