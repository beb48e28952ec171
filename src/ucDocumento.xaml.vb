' WPF user control for one document of work item idTr, which checks the document before apCL saves
' it. On save it validates the document type's description, rejects the save if the stored work
' group differs from the one in memory, and then serializes the filtered Estructura into the
' document. Errors go back through the ByRef Cancelar and MensajesError arguments.
Imports IWshRuntimeLibrary
Imports bdCOASVD
Imports tsWPF
Imports tsl5
Imports tsl5.Windows.Forms
Imports System.Data.Objects.SqlClient
Imports System.Xaml
Imports System.Data.SqlClient
Imports SolderelCrypt
Imports DevExpress.Xpf.Bars
Imports PKICOAS
Imports PelroNix.Utilidades
Imports PelroNix.Administracion
Imports DevExpress.Xpo.Metadata.Helpers
Imports tsl5.Utilidades
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows

Partial Public Class ucDocumento
    Inherits System.Windows.Controls.UserControl
    Implements tsWPF.IApCabLin

    ''' <summary>
    ''' Context that the pre-save validation queries for the registro enumeration and for document
    ''' type descriptions.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

    ''' <summary>
    ''' Declared WithEvents so that Handles apCL.AntesGuardar works. Its DataContext is the
    ''' Documentos entity being saved.
    ''' </summary>
    Private WithEvents apCL As tsWPF.ApCabLin
    Friend idTr As Int32
    Private Shared Progreso As Double
    Private btEnviar As New DevExpress.Xpf.Bars.BarButtonItem()
    Protected Friend dt As System.Windows.Threading.DispatcherTimer

    Friend disp As System.Windows.Threading.Dispatcher
    Private FirmanteActual As String

    ''' <summary>
    ''' On save, only elements with a non-empty RutaFichero are copied from here into
    ''' Doc.Estructura. This object itself is left unchanged.
    ''' </summary>
    Friend Estructura As New DesgloseDocumento

    'para bloquear en el destino cuando un fichero se está añadiendo
    Private Bloqueo As New Object

    Private fs As ExploradorOrigen.FileSystem

    Private Firmando As Boolean
    Friend _TipoDocumento As bdCOASVD.TiposDocumentos

    Dim urlPago As String = ""

    Public Shared cb_VisualizarDocumento As RoutedUICommand = New RoutedUICommand()
    Public Shared cb_Girar90 As RoutedUICommand = New RoutedUICommand()
    Public Shared cb_Girar180 As RoutedUICommand = New RoutedUICommand()
    Public Shared cb_Girar270 As RoutedUICommand = New RoutedUICommand()
    Public Shared cb_Actualizar As RoutedUICommand = New RoutedUICommand()

    ''' <param name="TipoDocumento">Un valor null significa que ya existe el documento y solo ha pasado su identificador</param>
    Public Sub New(ByVal idTrabajo As Int32, Optional TipoDocumento As bdCOASVD.TiposDocumentos = Nothing)

        idTr = idTrabajo
        _TipoDocumento = TipoDocumento

        InitializeComponent()

    End Sub

    'Ejecución previa a cualquier operación: Validaciones, comprobaciones, inicialización de valores, etc.
    Private Sub apCL_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable) Handles apCL.AntesGuardar
        Dim Doc As bdCOASVD.Documentos
        Dim TipoDoc As bdCOASVD.TiposDocumentos
        Dim idGrupoRegistro As Int32
        Dim bdAlternativo As bdCOASVD.COASVDEntities
        Dim GrupoTrabajo As Nullable(Of Integer)

        Doc = apCL.DataContext
        GrupoTrabajo = Doc.Trabajos.idGrupoTrabajo
        ' First throws if the TIPTRA.REGISTRO enumeration row is missing, so that row must exist
        ' before any save.
        idGrupoRegistro = (From x In bd.Enumeraciones Where x.Codigo = "TIPTRA.REGISTRO").First.idEnumeracion


        'DOCUMENTO DE REGISTRO

        If GrupoTrabajo = idGrupoRegistro Then
            Doc.DescripcionTipoDocumento = (From X In bd.TiposDocumentos Where X.idTipoDocumento = Doc.idTipoDocumento).First.Descripcion
        End If
        ' Looks the type up in the shared ListaTiposDocumentos list rather than in bd. First
        ' throws if the type is absent.
        TipoDoc = bdCOASVD.COASVDEntities.ListaTiposDocumentos.First(Function(X) X.idTipoDocumento = Doc.idTipoDocumento)
        If TipoDoc.PedirDescripcion Then
            If Doc.DescripcionTipoDocumento.NothingAVacio = "" Then
                ' Any earlier MensajesError table is replaced, not appended to. The single message
                ' is keyed 0.
                MensajesError = New System.Collections.Hashtable
                MensajesError.Add(0, "La descripción de otros tipos de documento es obligatoria")
                Cancelar = True
                Exit Sub
            End If
        End If

        If Not Cancelar Then

            ' Opens a separate context so the stored group is read fresh instead of from the
            ' tracked Doc.Trabajos. Using disposes it on every path, including Exit Sub.
            bdAlternativo = bdCOASVD.Utilidades.NuevaConexion(apCL.dcn.BasesDatos(0), False)
            Using bdAlternativo
                If Doc.Trabajos.idGrupoTrabajo <> (From x In bdAlternativo.Trabajos Where x.idTrabajo = Doc.idTrabajo).First.idGrupoTrabajo Then
                    MensajesError = New System.Collections.Hashtable
                    MensajesError.Add(0, "El grupo de trabajo ha cambiado. No se puede almacenar este documento")
                    Cancelar = True
                    Exit Sub
                Else
                    'solo se va a almacenar el estructurado
                    Dim ds As New DesgloseDocumento
                    ds.Elementos = (From es In Estructura.Elementos Select es Where es.RutaFichero <> "").ToList

                    ' Replaces the document's stored structure with the serialized, path-only
                    ' copy.
                    Doc.Estructura = tsl5.Utilidades.Serializar(ds)
                End If
            End Using
        End If

    End Sub

End Class
