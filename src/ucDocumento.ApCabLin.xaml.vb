' Lets a generic header/lines host (apCL) edit one document record. The host's events drive the
' work: Cargado reshapes the toolbar, EstadoCambiado sets defaults or editability and may start a
' timer, and Enlazar opens the file behind a clicked grid cell. RellenaEstructura turns the
' document type's base sections and the document's saved breakdown into one flat node list for
' gcDestino. State is shared through class fields, with apCL, bd, Estructura and fs used across
' methods. The host must call EstableceApCabLin and ObtieneContexto before any handler runs,
' because they set apCL and bd.
Imports bdCOASVD
Imports DevExpress.Xpf.Grid
Imports tsl5
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports DevExpress.Xpf.Editors
Imports tsWPF
Imports Microsoft.Win32
Imports SolderelCrypt
Imports tsUtilsPDF
Imports System.IO
Imports System.ComponentModel
Imports DevExpress.Xpf.Core
Imports PelroNix.ExploradorOrigen
Imports System.Security.Cryptography.X509Certificates
Imports DevExpress.Data
Imports DevExpress.Xpf.Bars
Imports System.Windows
Imports System.Windows.Media

Partial Public Class ucDocumento
    Inherits System.Windows.Controls.UserControl
    Implements IApCabLin

#Region " Variables de clase"

#End Region
#Region " Métodos privados de formulario "
    ''' <summary>
    ''' Rebuilds Estructura.Elementos from scratch on every call, whether from a btTablon click or a
    ''' state change. It adds a node for each base section of the document's type, ordered by
    ''' Apartado, and places the saved file rows for that section right after it.
    ''' </summary>
    Public Sub RellenaEstructura() Handles btTablon.ItemClick
        Try
            Dim dc As Documentos = apCL.DataContext
            Dim nd As DesgloseDocumento

            nd = New DesgloseDocumento

            ' When Estructura is Nothing or empty, nd stays an empty DesgloseDocumento, so only
            ' the bare sections are listed.
            If dc.Estructura.NothingAVacio <> "" Then nd = tsl5.Utilidades.deserializar(dc.Estructura, GetType(DesgloseDocumento))

            Estructura.Elementos.Clear()

            ' The query is deferred, so Count, Max and the For Each each run it against bd again.
            Dim ee = From es In bd.EstructuraDocumentoBase Where es.idTipoDocumento = dc.idTipoDocumento Order By es.Apartado

            Dim maximo As Integer = 0

            ' Seeding from the highest section id gives file rows ids above every section id. For
            ' example, with sections 10, 11 and 12, the files get ids 13, 14 and so on. With no
            ' sections, maximo stays 0 and the loop adds nothing.
            If ee.Count > 0 Then maximo = ee.Max(Function(x) x.idEstructura)

            For Each est In ee
                ' The "not sealable" flag is decided purely by matching text in the section
                ' description.
                Dim nodo As New Nodo With {.Apartado = est.Apartado, .ApartadoPadre = "", .DescripcionPadre = "", .Descripcion = est.Descripcion, .idPadre = est.idPadre, .NoEsSellable = est.Descripcion.Contains("DOCUMENTOS NO SELLABLES") Or est.Descripcion.Contains("DOCUMENTACIÓN DE SEGUIMIENTO DE OBRA"), .id = est.idEstructura, .RutaFichero = ""}

                Estructura.Elementos.Add(nodo)

                ' Saved entries are matched to this section by their parent section (idPadre); each
                ' one becomes a file row under it.
                Dim nodos As List(Of Nodo) = nd.Elementos.Where(Function(x) x.idPadre = est.idEstructura).ToList

                ' Marks this section and every ancestor as having children. Each ancestor must
                ' already be in Elementos, because First throws otherwise and the Catch rethrows
                ' it to the caller.
                If nodos.Count > 0 Then
                    Dim pad As Nodo

                    '' Marca todos los padres hasta el primer padre
                    nodo.ContieneHijos = True

                    pad = nodo

                    ' The walk stops at a root section, which is one whose idPadre is Nothing.
                    While pad.idPadre IsNot Nothing
                        pad = Estructura.Elementos.First(Function(x) x.id = pad.idPadre)
                        pad.ContieneHijos = True
                    End While
                End If

                ' File rows get fresh sequential ids instead of the saved ones. They keep idPadre
                ' so they stay attached to their section.
                For Each n In nodos
                    maximo += 1

                    Dim hijo As New Nodo With {.Apartado = "", .ApartadoPadre = est.Apartado, .DescripcionPadre = est.Descripcion, .Descripcion = "", .idPadre = n.idPadre, .NoEsSellable = n.NoEsSellable, .id = maximo, .RutaFichero = n.RutaFichero, .NombreFichero = IO.Path.GetFileName(n.RutaFichero), .Tamaño = n.Tamaño, .Fecha = n.Fecha}

                    Estructura.Elementos.Add(hijo)
                Next
            Next

            gcDestino.ItemsSource = Estructura.Elementos

            gcDestino.RefreshData()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Runs once the host has built its toolbar. It drops the "new" link, which matches Nuevos =
    ''' False in ObtienePermisos, and adds the unlock and send buttons. First throws if no link
    ''' named ilNuevo exists.
    ''' </summary>
    Private Sub apCL_Cargado() Handles apCL.Cargado
        Dim itemNuevo As BarItemLinkBase = apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Where(Function(it) it.Name = "ilNuevo").First

        apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Remove(itemNuevo)

        Dim bi As New BarButtonItem With {.Name = "btDesbloqueaDoc"}

        Dim stream = New MemoryStream
        My.Resources.remove_signature_icon.Save(stream, System.Drawing.Imaging.ImageFormat.Png)

        ' The glyph comes from the pack resource. The stream above is not used for it.
        bi.Glyph = New Imaging.BitmapImage(New Uri("pack://application:,,,/Resources/remove-signature-icon.png"))
        bi.Hint = "Elimina Firmas (Desbloquea documento ya firmado (elimina firmas)"

        apCL.ContenedorCL.BarraBotones.Items.Add(bi)

        Dim ild As New BarButtonItemLink With {.Name = "ilDesbloqueaDoc", .BarItemName = bi.Name}

        ' Inserting at Count - 3 keeps the last three links at the end and needs at least three
        ' links. The second insert, made after the count has grown by one, lands right after this
        ' one.
        apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Insert(apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Count - 3, ild)

        AddHandler bi.ItemClick, AddressOf EliminaFirmas_ItemClick

        btEnviar.Name = "btEnviar"
        btEnviar.Glyph = New Imaging.BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/Images/Miscellaneous/Publish_16x16.png"))
        btEnviar.Hint = "Enviar Documento al SOLDEREL"

        apCL.ContenedorCL.BarraBotones.Items.Add(btEnviar)

        Dim ilEnviar As New BarButtonItemLink With {.Name = "ilEnviar", .BarItemName = btEnviar.Name}

        apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Insert(apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Count - 3, ilEnviar)

        AddHandler btEnviar.ItemClick, AddressOf btEnviar_ItemClick

        apCL.ContenedorCL.MenuDiseño.IsEnabled = False '' Sobra el diseñador cuando diseña un ucDocumento.

        ' fs is the tree's DataContext. Selecting a child in that tree is then routed to
        ' fsHijoSeleccionado.
        fs = tlcOrigen.DataContext

        AddHandler fs.HijoSeleccionado, AddressOf fsHijoSeleccionado
    End Sub

    ''' <summary>
    ''' Dispatches clicks on link columns by lower-cased field name. The first three cases expect a
    ''' FicherosColegiados row and the rest a FicherosColegio row, so the cast fails for any other
    ''' row type.
    ''' </summary>
    Private Sub apCL_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles apCL.Enlazar
        Select Case Celda.Column.FieldName.ToLower
            Case "verdocumento"

                Dim fic As FicherosColegiados = Celda.RowData.Row

                AbreFicheroColegiado(fic, False)

            Case "verdocumentacionadjunta"
                Dim fic As FicherosColegiados = Celda.RowData.Row

                AbreFicheroColegiado(fic, True)
            Case "veracusederecibo"
                Dim fic As FicherosColegiados = Celda.RowData.Row

                AbreAcuseRecibo(fic)
            Case "veracusevisadorecibido"
                Dim fic As FicherosColegio = Celda.RowData.Row

                AbreAcuseVisadoRecibido(fic)
            Case "nombrefichero", "guardarunacopia"
                Dim ff As FicherosColegio = Celda.RowData.Row
                ' The same row opens for viewing from the nombrefichero column and saves a copy
                ' from the guardarunacopia column.
                Dim guardar As Boolean = (Celda.Column.FieldName.ToLower = "guardarunacopia")

                ' File type codes not listed here do nothing.
                Select Case ff.Enumeraciones.Codigo
                    Case "TFCOAS.DOCVIS"
                        AbreFicheroColegio(ff.idFicheroColegio, guardar)
                    Case "TFCOAS.FRA"
                        AbreFactura(bd, ff.idFicheroColegio, guardar)
                    Case "TFCOAS.NV"
                        AbreNotaVisado(bd, ff.idFicheroColegio, guardar)
                    Case "TFCOAS.AC"
                        AbreAvisoCobro(bd, ff.idFicheroColegio, guardar)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Only the Nuevo and Modificar states are handled. Any exception is shown in a message box
    ''' instead of propagating to the host.
    ''' </summary>
    Private Sub apCL_EstadoCambiado(EstadoAnterior As tsWPF.EstadosCablin, EstadoNuevo As tsWPF.EstadosCablin) Handles apCL.EstadoCambiado
        Try
            Dim Doc As Documentos = apCL.DataContext

            Select Case EstadoNuevo
                Case EstadosCablin.Nuevo
                    ' First throws if _TipoDocumento's id is not in TiposDocumentos. The message
                    ' box then reports it, and the rest of the setup is skipped.
                    Dim td As TiposDocumentos = bd.TiposDocumentos.First(Function(x) x.idTipoDocumento = _TipoDocumento.idTipoDocumento)

                    Doc.idTipoDocumento = _TipoDocumento.idTipoDocumento
                    Doc.TiposDocumentos = td
                    Doc.idEstado = 2
                    Doc.FechaCreacion = bd.AhoraSqlServer

                    RellenaEstructura()
                    ResaltaFicheros()

                    Doc.ActualizaDescripcionTipoDocumentoTmp()
                    HabilitaDeshabilitaBotones(Doc, False)
                    teDescripcionOtros.IsReadOnly = Not Doc.DescripcionTipoDocumentoModificable
                Case EstadosCablin.Modificar
                    Dim ListaFicheros As IEnumerable(Of FicherosColegiados)

                    ' The prepayment fields are locked only when a reference exists and equals the
                    ' assigned one. For example, "R1"/"R1" is read-only, while "R1"/"" or ""/""
                    ' stays editable.
                    If Doc.ReferenciaPagoAnticipado <> "" And (Doc.ReferenciaPagoAnticipado = Doc.ReferenciaPagoAnticipadoAsignada) Then
                        teReferenciaPagoAnticipado.IsReadOnly = True
                        teImportePagoAnticipado.IsReadOnly = True
                    Else
                        teReferenciaPagoAnticipado.IsReadOnly = False
                        teImportePagoAnticipado.IsReadOnly = False

                    End If

                    If Doc.DocumentoGeneradoExternamente Then
                        rbHerramientaExterna.IsChecked = True
                    End If

                    HabilitaDeshabilitaBotones(Doc, False)

                    ' Ordering by FechaGeneracion makes Last the most recently generated file,
                    ' which is the one whose status decides the timer.
                    ListaFicheros = Doc.FicherosColegiados.OrderBy(Function(x) x.FechaGeneracion)

                    If Doc.idTipoDocumento > 0 Then RellenaEstructura()

                    If ListaFicheros.Count > 0 Then
                        ' When send records are available, the timer starts if the latest file's
                        ' first send record is in one of the listed states. Otherwise, the file's
                        ' own idEstado must equal ComunicadoColegio.
                        If Envios.FicherosEnvios IsNot Nothing Then
                            Dim fien = From fi In Envios.FicherosEnvios Where fi.idFichero = ListaFicheros.Last.idFicheroColegiado

                            If fien.Count > 0 AndAlso (fien.First.Estado = Estados.EstadoEnvio.Subido Or fien.First.Estado = Estados.EstadoEnvio.FirmadoLocalmente Or fien.First.Estado = Estados.EstadoEnvio.SoloGenerado Or fien.First.Estado = Estados.EstadoEnvio.FirmadoLocalmente) Then
                                IniciarTemporizador()
                            End If
                        Else
                            Dim est As Integer? = ListaFicheros.Last.idEstado
                            If est.Value = Estados.EstadosFicheros.ComunicadoColegio Then
                                IniciarTemporizador()
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error en EstadoCambiado")
        End Try
    End Sub

#End Region
#Region " Propiedades de la clase "
    ''' <summary>
    ''' The file picker opens only when the external-tool option is both checked and enabled.
    ''' ShowDialog returns a nullable Boolean, and a Nothing result is treated as False.
    ''' </summary>
    Private Sub RutaDocumentoAdjunto_DefaultButtonClick(sender As Object, e As RoutedEventArgs) Handles beDocumentoExterno.DefaultButtonClick
        If rbHerramientaExterna.IsChecked And rbHerramientaExterna.IsEnabled Then
            Dim ofd As New Microsoft.Win32.OpenFileDialog

            ofd.CheckPathExists = True
            ofd.Filter = "Documento pdf|*.pdf"

            If ofd.ShowDialog Then
                beDocumentoExterno.EditValue = ofd.FileName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the main document picker, but the chosen path goes to the attachment editor.
    ''' </summary>
    Private Sub RutaDocumentoExternoAdjunto_DefaultButtonClick(sender As Object, e As RoutedEventArgs) Handles beDocumentoExternoAdjunto.DefaultButtonClick
        If rbHerramientaExterna.IsChecked And rbHerramientaExterna.IsEnabled Then
            Dim ofd As New Microsoft.Win32.OpenFileDialog

            ofd.CheckPathExists = True
            ofd.Filter = "Documento pdf|*.pdf"

            If ofd.ShowDialog Then
                beDocumentoExternoAdjunto.EditValue = ofd.FileName
            End If
        End If
    End Sub

#End Region
#Region " Propiedades de la Interface IApCabLin "

#Region " Propiedadas de sólo lectura "
    ''' <summary>
    ''' Fixed values the host reads. CampoIndice and NombreTablaBase must match the Documentos
    ''' entity key and table for the host's queries to work.
    ''' </summary>
    Public ReadOnly Property Titulo() As String Implements tsWPF.IApCabLin.Titulo
        Get
            Return "Documento"
        End Get
    End Property

    Public ReadOnly Property CampoIndice() As String Implements IApCabLin.CampoIndice
        Get
            Return "idDocumento"
        End Get
    End Property

    Public ReadOnly Property NombreTablaBase() As String Implements IApCabLin.NombreTablaBase
        Get
            Return "Documentos"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Every handler reads apCL, so the host must call this first.
    ''' </summary>
    Public Sub EstableceApCabLin(ApCabLin As tsWPF.ApCabLin) Implements tsWPF.IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements tsWPF.IApCabLin.ObtieneContexto
        ' Opens a new context on the first database of the connection. The same bd is then used by
        ' every other method in the class.
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)

        Return bd
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements tsWPF.IApCabLin.ObtienePermisos
        Dim p As New Permisos

        p.Consultar = True
        p.Eliminar = True
        p.Modificar = True

        p.Otros = True
        p.Nuevos = False

        Return p
    End Function

    ''' <summary>
    ''' Uses NRL as the tab title when it is set, and otherwise falls back to the id, for example
    ''' "id: 57".
    ''' </summary>
    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        Dim Doc As Documentos = apCL.DataContext

        If Doc.NRL.NothingAVacio = "" Then
            Return "id: " & Doc.idDocumento
        Else
            Return Doc.NRL
        End If
    End Function

#End Region

#Region " Firmar una carpeta "
    ''' <summary>
    ''' Firmando blocks re-entry, so a second click while CalcularGastosYFirma is running is
    ''' ignored. The Finally clears the flag even when signing throws.
    ''' </summary>
    Private Sub Firmar_Click(sender As Object, e As RoutedEventArgs)
        If Firmando = False Then
            Firmando = True

            Try
                CalcularGastosYFirma(True)
            Finally
                Firmando = False
            End Try
        End If
    End Sub


#End Region

#Region " Funciones de control de controles"

#End Region

End Class
