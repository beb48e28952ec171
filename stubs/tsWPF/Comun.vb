' Stand-in for the maker's WPF framework tsWPF: the contracts of the hosted screens and the small types they name.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.Docking

Namespace tsWPF

    ''' <summary>A list screen hosted by ApLineas.</summary>
    Public Interface IApLineas
        ReadOnly Property Titulo As String
        ReadOnly Property NombreTablaBase As String
        Sub EstableceDataContext(ByRef DataContext As Object, Optional BackGround As Boolean = False)
        Sub Nuevo()
        Sub EstableceApLin(ApLin As ApLineas)
        Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext
        Function ObtienePermisos() As Permisos
        Function ObtieneRejilla() As tsGridControl
        Function ObtieneCampoIndice() As String
    End Interface

    ''' <summary>A header/detail screen of one record, hosted by ApCabLin.</summary>
    Public Interface IApCabLin
        ReadOnly Property Titulo As String
        ReadOnly Property CampoIndice As String
        ReadOnly Property NombreTablaBase As String
        Sub EstableceApCabLin(ApCabLin As ApCabLin)
        Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext
        Function ObtienePermisos() As Permisos
        Function ObtieneTituloPestaña() As String
        Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False)
        Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object
    End Interface

    ''' <summary>
    ''' State of a header/detail tab: a record not saved yet, or a stored record open to read and edit. The screens
    ''' name each of the two under several names, which are the same values.
    ''' </summary>
    Public Enum EstadosCablin
        Nuevo = 1
        Alta = 1
        NuevoConGuardado = 1
        Consulta = 2
        Consultando = 2
        ConsultaConModificacion = 2
        Modificar = 2
        Modificacion = 2
        Modificado = 2
        Edicion = 2
    End Enum

    ''' <summary>What the user may do on a screen.</summary>
    Public Class Permisos
        Public Property Consultar As Boolean
        Public Property Nuevos As Boolean
        Public Property Modificar As Boolean
        Public Property Eliminar As Boolean
        Public Property Otros As Boolean
    End Class

    ''' <summary>Description of the field that an editor edits.</summary>
    Public Class PropiedadesTS
        Public Property NombreCampo As String
        Public Property NombreTabla As String
        Public Property TituloCampo As String
        Public Property TipoControl As String
        Public Property Usado As Boolean
    End Class

    ''' <summary>Attaches a PropiedadesTS to an editor that is not inside a tsLayoutItem.</summary>
    Public Class pTS
        Public Shared ReadOnly propiedadestsProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("propiedadests", GetType(PropiedadesTS), GetType(pTS))

        Public Shared Function Getpropiedadests(d As DependencyObject) As PropiedadesTS
            Return CType(d.GetValue(propiedadestsProperty), PropiedadesTS)
        End Function

        Public Shared Sub Setpropiedadests(d As DependencyObject, valor As PropiedadesTS)
            d.SetValue(propiedadestsProperty, valor)
        End Sub
    End Class

    ''' <summary>A field that failed its validation.</summary>
    Public Class ErrorValidacion
        Public Property NombreCampo As String
        Public Property Mensaje As String
        Public Property Tipo As DevExpress.XtraEditors.DXErrorProvider.ErrorType

        ''' <summary>Control and Valor are what failed; nothing reads them back.</summary>
        Public Sub New(NombreCampo As String, Control As Object, Mensaje As String, Valor As Object, Tipo As DevExpress.XtraEditors.DXErrorProvider.ErrorType)
            Me.NombreCampo = NombreCampo
            Me.Mensaje = Mensaje
            Me.Tipo = Tipo
        End Sub
    End Class

    ''' <summary>The fields of a screen that are invalid now; a critical one stops the save.</summary>
    Public Class ErroresValidacion
        Inherits List(Of ErrorValidacion)

        Public Sub EliminaError(NombreCampo As String)
            RemoveAll(Function(x) String.Equals(x.NombreCampo, NombreCampo, StringComparison.OrdinalIgnoreCase))
        End Sub
    End Class

    ''' <summary>Two-way binding of an editor to a field of the record, which tells the host when the field is written.</summary>
    Public Class RelacionBD
        Inherits MarkupExtension

        Public Property Path As String

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return New Binding(Path) With {.Mode = BindingMode.TwoWay, .NotifyOnSourceUpdated = True}.ProvideValue(serviceProvider)
        End Function
    End Class

    ''' <summary>Free-text box of the forms.</summary>
    Public Class htmlTextBox
        Inherits Controls.TextBox
    End Class

    ''' <summary>Drop-down list of the forms.</summary>
    Public Class htmlComboBox
        Inherits Controls.ComboBox
    End Class

    ''' <summary>Box holding the path of an image file.</summary>
    Public Class htmlEditImageFilePath
        Inherits Controls.TextBox
    End Class

    ''' <summary>Shared helpers of the tabs.</summary>
    Public NotInheritable Class Comun

        ''' <summary>State of a free-form screen (tsUserControl): a record not saved yet, or a stored one.</summary>
        Public Enum EstadosAplicacion
            Nuevo = 1
            Modificado = 2
        End Enum

        ''' <summary>
        ''' Reloads, from a new context, the screens open in the tabs of a layout group (and of the groups inside it):
        ''' only the tab tagged Tag when it is given, never the one tagged TagExcluido (the caller's, already current).
        ''' The fourth argument is not used by this stand-in.
        ''' </summary>
        Public Shared Sub RefrescaAplicaciones(Grupo As LayoutGroup, Tag As Object, TagExcluido As Object, Reservado As Object)
            For Each p In Paneles(Grupo).ToList
                If Tag IsNot Nothing AndAlso Not Equals(p.Tag, Tag) Then Continue For
                If TagExcluido IsNot Nothing AndAlso Equals(p.Tag, TagExcluido) Then Continue For
                Refresca(p)
            Next
        End Sub

        Friend Shared Iterator Function Paneles(Grupo As LayoutGroup) As IEnumerable(Of DocumentPanel)
            For Each i In Grupo.Items
                If TypeOf i Is DocumentPanel Then
                    Yield CType(i, DocumentPanel)
                ElseIf TypeOf i Is LayoutGroup Then
                    For Each p In Paneles(CType(i, LayoutGroup))
                        Yield p
                    Next
                End If
            Next
        End Function

        ''' <summary>Reloads the screen of one tab, whatever its host.</summary>
        Friend Shared Sub Refresca(p As DocumentPanel)
            If TypeOf p.Content Is ContenedorLineas Then CType(p.Content, ContenedorLineas).apLinea.RefrescaUC(True, False)
            If TypeOf p.Content Is ContenedorCabLin Then CType(p.Content, ContenedorCabLin).Aplicacion.RefrescaUC(True, False)
            If TypeOf p.Content Is ContenedorAplicacion Then CType(p.Content, ContenedorAplicacion)._Aplicacion.RefrescaUC(True, False)
        End Sub

        ''' <summary>The first tab of the group with this tag, or Nothing.</summary>
        Friend Shared Function PanelConTag(Grupo As DocumentGroup, Tag As Object) As DocumentPanel
            Return Grupo.Items.OfType(Of DocumentPanel).FirstOrDefault(Function(p) Equals(p.Tag, Tag))
        End Function

        ''' <summary>Puts a new tab in the group and brings it to the front.</summary>
        Friend Shared Function AbrePanel(Grupo As DocumentGroup, Tag As Object, Caption As String, Contenido As Object) As DocumentPanel
            Dim p As New DocumentPanel With {.Tag = Tag, .Caption = Caption, .Content = Contenido}
            Grupo.Items.Add(p)
            Activa(Grupo, p)
            Return p
        End Function

        Friend Shared Sub Activa(Grupo As DocumentGroup, p As DocumentPanel)
            Grupo.SelectedTabIndex = Grupo.Items.IndexOf(p)
        End Sub

        ''' <summary>The elements of type T inside an element, through its logical tree.</summary>
        Friend Shared Iterator Function Descendientes(Of T As DependencyObject)(raiz As DependencyObject) As IEnumerable(Of T)
            For Each h In LogicalTreeHelper.GetChildren(raiz).OfType(Of DependencyObject)
                If TypeOf h Is T Then Yield CType(h, T)
                For Each d In Descendientes(Of T)(h)
                    Yield d
                Next
            Next
        End Function

        ''' <summary>The record tabs tagged with these tags reload when they are next shown.</summary>
        Friend Shared Sub MarcaPadres(Grupo As DocumentGroup, Tags As String())
            For Each p In Grupo.Items.OfType(Of DocumentPanel).Where(Function(x) Tags.Contains(TryCast(x.Tag, String)))
                Dim c = TryCast(p.Content, ContenedorCabLin)
                If c IsNot Nothing Then c.Aplicacion.Refrescar = True
            Next
        End Sub

        ''' <summary>The field an editor edits: the PropiedadesTS of its tsLayoutItem, or the one attached to it.</summary>
        Friend Shared Function Campo(editor As FrameworkElement) As PropiedadesTS
            Dim li = TryCast(editor.Parent, tsLayoutItem)
            If li IsNot Nothing AndAlso li.PropiedadesTS IsNot Nothing Then Return li.PropiedadesTS
            Return pTS.Getpropiedadests(editor)
        End Function

        ''' <summary>Value of a property of an object, by name.</summary>
        Friend Shared Function Valor(o As Object, Propiedad As String) As Object
            Return o.GetType.GetProperty(Propiedad, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).GetValue(o)
        End Function
    End Class

    ''' <summary>Image helpers.</summary>
    Public Module modExtensiones

        ''' <summary>A PNG of what the element shows, scaled by Escala and rendered at Resolucion dots per inch.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function ObtieneImagen(Elemento As FrameworkElement, Escala As Double, Resolucion As Integer) As Byte()
            Dim ancho = CInt(Math.Ceiling(Elemento.ActualWidth * Escala * Resolucion / 96))
            Dim alto = CInt(Math.Ceiling(Elemento.ActualHeight * Escala * Resolucion / 96))
            Dim rtb As New RenderTargetBitmap(ancho, alto, Resolucion, Resolucion, PixelFormats.Pbgra32)
            Dim dv As New DrawingVisual
            Using dc = dv.RenderOpen()
                dc.PushTransform(New ScaleTransform(Escala, Escala))
                dc.DrawRectangle(New VisualBrush(Elemento), Nothing, New Rect(0, 0, Elemento.ActualWidth, Elemento.ActualHeight))
            End Using
            rtb.Render(dv)
            Dim png As New PngBitmapEncoder
            png.Frames.Add(BitmapFrame.Create(rtb))
            Using ms As New IO.MemoryStream
                png.Save(ms)
                Return ms.ToArray
            End Using
        End Function

    End Module

End Namespace

Namespace tsWPF.Utilidades

    Public Module Varias

        ''' <summary>True when another copy of this program is running.</summary>
        Public Function PrevInstance() As Boolean
            Dim actual = Process.GetCurrentProcess
            Return Process.GetProcessesByName(actual.ProcessName).Any(Function(p) p.Id <> actual.Id)
        End Function

    End Module

End Namespace
