' Plugs a document form into a tsWPF ApCabLin host through IApCabLin, reporting a fixed title, the
' key field idDocumento, the base table Documentos and permissions that allow everything except
' creating records. The host first hands over its ApCabLin with EstableceApCabLin, which hooks
' every apCL handler in the class, and then gets its data context from ObtieneContexto, which
' stores it in bd. On load, the toolbar is rebuilt. After a save, the edited document's
' architects, collaborators and owners are copied onto other documents of the same work. Link
' cells open the related files, and state changes set defaults or restrict editing.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.IO

Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Docking

Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Imports System.Data.Entity
Imports System.ServiceModel

Imports tsl5
Imports tsWPF
Imports bdCOASVD

Imports tsl5.Extensiones.StringExtensions
Imports DevExpress.Mvvm.Native
Imports System.Drawing.Imaging

#End Region

Partial Public Class ucComEncargo
    Inherits System.Windows.Controls.UserControl
    Implements IApCabLin

#Region "Propiedades del TabItem"
    Public ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "Comunicación Encargo"
        End Get
    End Property
    ''' <summary>
    ''' Key column returned to the host through IApCabLin for records of the base table below.
    ''' </summary>
    Public ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            Return "idDocumento"
        End Get
    End Property

    Public ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "Documentos"
        End Get
    End Property


    Public Sub EstableceApCabLin(ApCabLin As tsWPF.ApCabLin) Implements IApCabLin.EstableceApCabLin
        ' apCL is declared WithEvents, so this assignment attaches every Handles apCL handler in
        ' the class. The host must call it before raising any of those events.
        apCL = ApCabLin
    End Sub

    Public Function ObtieneContexto(ByVal dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
        ' The context opens on the first database of the connection data and is kept in bd, which
        ' the save, link and state handlers below reuse.
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements tsWPF.IApCabLin.ObtienePermisos
        ' Every flag except Nuevos is granted, and the result goes back to the host through
        ' IApCabLin.
        Dim p As New tsWPF.Permisos

        p.Consultar = True
        p.Eliminar = True
        p.Modificar = True
        p.Otros = True
        p.Nuevos = False 'El alta de documentos tiene un proceso especial.

        Return p
    End Function

#End Region

#Region "Evento Cargado"
    ''' <summary>
    ''' Runs when the host finishes loading. It removes the New and design links from the first bar
    ''' and adds three buttons: generate PDF, remove signatures and send.
    ''' </summary>
    Private Sub apCL_Cargado() Handles apCL.Cargado

        Try

            'Eliminamos la opcion de diseñar plantilla. Además de eliminarla, debe ocultarse la opcion seleccionar formato impresion,
            'en las Propiedades del Catalogo al registrar ItemClick (ver en ucCatálogo)
            apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Remove(apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Where(Function(it) it.Name = "ilNuevo").First)
            apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Remove(apCL.ContenedorCL.ilDiseño)

            Dim b As New BarButtonItem
            b.Name = "btGenerarPDF"
            b.Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/Images/Export/ExportToPDF_16x16.png"))
            b.Hint = "Generar PDF de la comunicación de Encargo"
            apCL.ContenedorCL.BarraBotones.Items.Add(b)

            Dim ilb As New BarButtonItemLink
            ilb.Name = "ilGenerarPDF"
            ilb.BarItemName = b.Name

            ' Inserting at Count - 3 puts the link just before the bar's last three. Each insert
            ' adds one link, so the next one lands after it. Example: with 10 links, PDF goes to
            ' index 7, remove-signatures to 8 and send to 9, ahead of the original last three.
            apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Insert(apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Count - 3, ilb)

            AddHandler b.ItemClick, AddressOf ComEncargo_ItemClick

            Dim c As New BarButtonItem
            c.Name = "btDesbloqueaDoc"

            'GENERAR CODIGO ICONO
            Dim ms = New MemoryStream()
            My.Resources.remove_signature_icon.Save(ms, ImageFormat.Png)
            ' The glyph is loaded from the application's resource URI.
            c.Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/Resources/remove-signature-icon.png"))

            c.Hint = "Elimina Firmas (Desbloquea comunicación de encargo ya firmada (elimina firmas)"
            apCL.ContenedorCL.BarraBotones.Items.Add(c)

            Dim ilc As New BarButtonItemLink
            ilc.Name = "ilDesbloqueaDoc"
            ilc.BarItemName = c.Name

            apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Insert(apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Count - 3, ilc)

            AddHandler c.ItemClick, AddressOf EliminaFirmas_ItemClick

            ' btEnviar is not created here. The existing item gets its name, glyph and hint and is
            ' then added and linked by name like the two buttons above.
            btEnviar.Name = "btEnviar"
            btEnviar.Glyph = New System.Windows.Media.Imaging.BitmapImage(New Uri("pack://application:,,,/DevExpress.Images.v23.2;component/Images/Miscellaneous/Publish_16x16.png"))
            btEnviar.Hint = "Enviar Comunicación de Encargo al Colegio"

            apCL.ContenedorCL.BarraBotones.Items.Add(btEnviar)

            Dim ile As New BarButtonItemLink
            ile.Name = "ilEnviar"
            ile.BarItemName = btEnviar.Name

            apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Insert(apCL.ContenedorCL.BarraBotones.Bars(0).ItemLinks.Count - 3, ile)

            AddHandler btEnviar.ItemClick, AddressOf btEnviar_ItemClick

        Catch ex As Exception
            ' Errors go both to the host's error routine and to a message box.
            Comun.ErrorNoControladoApCL(apCL, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub
#End Region

#Region "DespuesGuardar"
    ''' <summary>
    ''' Runs after the host saves. For each target document, it replaces the architect, collaborator
    ''' and owner rows with copies of the edited document's rows.
    ''' </summary>
    Private Sub apCL_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, Cancelar As Boolean) Handles apCL.DespuesGuardar
        'INSERTAR REGISTROS DE LOC COLABORADORES Y PROMOTORES
        Try
            ' Flags apclTR for refresh when it is set.
            If apclTR IsNot Nothing Then apclTR.Refrescar = True

            Dim d As Documentos = apCL.DataContext
            ' Targets are documents of the same Trabajos with a type set, a type code other than
            ' "comun.encargo prof." in any letter case, and idEstado 2, 3, 4, 6, 10 or 11. AndAlso
            ' skips TiposDocumentos when idTipoDocumento is null.
            Dim docsAnteriores = (From x In d.Trabajos.Documentos Where _
                (Not IsNothing(x.idTipoDocumento) AndAlso Not x.TiposDocumentos.Codigo.ToLower = "comun.encargo prof." AndAlso
                (x.idEstado = 2 Or x.idEstado = 10 Or x.idEstado = 11 Or x.idEstado = 3 Or x.idEstado = 4 Or x.idEstado = 6)) _
                ).ToList

            ' The deletes and saves of every target document run in one transaction.
            Using ts As New Transactions.TransactionScope
                For Each da In docsAnteriores
                    ' The target's rows are deleted by direct SQL first, so the copies below
                    ' replace its rows instead of adding to them. The {0} placeholder passes
                    ' idDocumento as a parameter. Only FicherosColegiados rows without FechaEnvio
                    ' are removed, so files already sent stay.
                    bd.ExecuteStoreCommand("DELETE FROM ArqInter WHERE idDocumento={0}", da.idDocumento)
                    bd.ExecuteStoreCommand("DELETE FROM Colaboradores WHERE idDocumento={0}", da.idDocumento)
                    bd.ExecuteStoreCommand("DELETE FROM Propiedades WHERE idDocumento={0}", da.idDocumento)
                    bd.ExecuteStoreCommand("DELETE FROM FicherosColegiados WHERE idDocumento={0} and FechaEnvio is null", da.idDocumento)

                    'Soy el padre del trabajo ha sido el redactor
                    For Each arq In d.ArqInter
                        ' Each copy is a new entity pointing at the target's idDocumento, and
                        ' every percentage field is carried over. The source rows stay on d.
                        Dim nuevaArqi As New ArqInter
                        nuevaArqi.idColegiado = arq.idColegiado
                        nuevaArqi.idDocumento = da.idDocumento
                        nuevaArqi.idSdad = arq.idSdad
                        nuevaArqi.idTipoIntervencion = arq.idTipoIntervencion
                        nuevaArqi.PorcentajeCOOSS = arq.PorcentajeCOOSS
                        nuevaArqi.PorcentajeDIREEJEC = arq.PorcentajeDIREEJEC
                        nuevaArqi.PorcentajeDIREOBRA = arq.PorcentajeDIREOBRA
                        nuevaArqi.PorcentajeESSEBSS = arq.PorcentajeESSEBSS
                        nuevaArqi.PorcentajeFUNICA = arq.PorcentajeFUNICA
                        nuevaArqi.PorcentajeIntervencion = arq.PorcentajeIntervencion
                        nuevaArqi.PorcentajePBASICO = arq.PorcentajePBASICO
                        nuevaArqi.PorcentajePEJECUCION = arq.PorcentajePEJECUCION
                        nuevaArqi.PorcentajePROYECTO = arq.PorcentajePROYECTO
                        nuevaArqi.TipoIntervencionHP = arq.TipoIntervencionHP

                        bd.ArqInter.AddObject(nuevaArqi)
                    Next

                    'Colaboradores
                    For Each col In d.Colaboradores
                        Dim nuevoCol As New Colaboradores
                        nuevoCol.DescripcionTrabajo = col.DescripcionTrabajo
                        nuevoCol.idDocumento = da.idDocumento
                        nuevoCol.idEntidad = col.idEntidad

                        bd.Colaboradores.AddObject(nuevoCol)
                    Next

                    'Promotores
                    For Each prop In d.Propiedades
                        Dim nuevaProp As New Propiedades
                        nuevaProp.idEntidad = prop.idEntidad
                        nuevaProp.Participacion = prop.Participacion
                        nuevaProp.idDocumento = da.idDocumento

                        bd.Propiedades.AddObject(nuevaProp)
                    Next

                    ' Changes are saved once per target document. If one save throws, the loop stops,
                    ' the transaction is not completed, so no target document keeps the deletes or
                    ' saves above, and the message box shows the error.
                    bd.SaveChanges()

                Next
                ' The transaction is completed only after every target document has been
                ' processed.
                ts.Complete()
            End Using

        Catch ex As Exception
            ' Errors are only shown, and the host's save itself is not undone here.
            DXMessageBox.Show(ex.Message)
        End Try

    End Sub
#End Region

#Region "Enlazar"
    ''' <summary>
    ''' Dispatches on the lowercase field name of the clicked link cell. The row is read as
    ''' FicherosColegiados or FicherosColegio depending on the column.
    ''' </summary>
    Private Sub apCL_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles apCL.Enlazar

        Select Case Celda.Column.FieldName.ToLower
            Case "verdocumento"
                Dim Fichero As bdCOASVD.FicherosColegiados = Celda.RowData.Row
                Comun.AbreFicheroColegiado(Fichero, False)
            Case "verdocumentacionadjunta"
                Dim Fichero As bdCOASVD.FicherosColegiados = Celda.RowData.Row
                Comun.AbreFicheroColegiado(Fichero, True)
            Case "veracusederecibo"
                Dim Fichero As bdCOASVD.FicherosColegiados = Celda.RowData.Row
                Comun.AbreAcuseRecibo(Fichero)
            Case "veracusevisadorecibido"
                Dim Fichero As bdCOASVD.FicherosColegio = Celda.RowData.Row
                Comun.AbreAcuseVisadoRecibido(Fichero)
            Case "nombrefichero", "guardarunacopia"
                Dim Fichero As bdCOASVD.FicherosColegio = Celda.RowData.Row
                ' Both columns open the same file, and guardarunacopia only sets the copy flag to
                ' True. A Fichero code other than the three below does nothing.
                Dim GuardarUnaCopia As Boolean = Celda.Column.FieldName.ToLower = "guardarunacopia"
                Select Case Fichero.Enumeraciones.Codigo
                    Case "TFCOAS.FRA"
                        Comun.AbreFactura(bd, Fichero.idFicheroColegio, GuardarUnaCopia)
                    Case "TFCOAS.DOCVIS"
                        Comun.AbreFicheroColegio(Fichero.idFicheroColegio, GuardarUnaCopia)
                    Case "TFCOAS.NV"
                        Comun.AbreNotaVisado(bd, Fichero.idFicheroColegio, GuardarUnaCopia)
                End Select
        End Select

    End Sub
#End Region

#Region "EstadoCambiado"
    ''' <summary>
    ''' On NUEVO, the document starts in state 2 with its creation date taken from the database
    ''' server. On MODIFICAR, the latest file and the document state decide whether a timer starts
    ''' and whether editing is allowed.
    ''' </summary>
    Private Sub apCL_EstadoCambiado(EstadoAnterior As tsWPF.EstadosCablin, EstadoNuevo As tsWPF.EstadosCablin) Handles apCL.EstadoCambiado

        Try
            'Tenemos que comprobar si estamos dando de alta un documnto.
            Dim d As Documentos = apCL.DataContext

            Select Case EstadoNuevo

                Case tsWPF.EstadosCablin.NUEVO
                    d.idEstado = 2
                    d.FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                    HabilitaDeshabilitaBotones(d, False)
                Case tsWPF.EstadosCablin.MODIFICAR
                    HabilitaDeshabilitaBotones(d, False)
                    'Nos aseguramos que podemos modificar o no el documento en función de su estado.
                    Dim ficheros = From x In d.FicherosColegiados Order By x.FechaGeneracion
                    If ficheros.Count > 0 Then
                        If Envios.FicherosEnvios IsNot Nothing Then
                            ' When the send list is loaded, the timer starts if the latest file's
                            ' entry has one of the listed send states. Otherwise, the file's own
                            ' idEstado is checked, and a null idEstado throws into the Catch.
                            Dim files = From x In Envios.FicherosEnvios Where x.idFichero = ficheros.Last.idFicheroColegiado
                            If files.Count > 0 AndAlso
                                (files.First.Estado = bdCOASVD.Estados.EstadoEnvio.SoloGenerado = True Or files.First.Estado = bdCOASVD.Estados.EstadoEnvio.FirmadoLocalmente = True _
                             Or files.First.Estado = bdCOASVD.Estados.EstadoEnvio.Subido = True Or files.First.Estado = bdCOASVD.Estados.EstadoEnvio.FirmadoLocalmente = True) Then
                                IniciarTemporizador()
                            End If
                        Else
                            'Si tenemos el estado "Sin generar PDF" es la manera de saber que el documento está bloqueado.
                            If ficheros.Last.idEstado.Value = Estados.EstadosFicheros.ComunicadoColegio Then
                                IniciarTemporizador()
                            End If
                        End If
                    End If

                    ' Only states 2, 10 and 11 stay editable. Example: idEstado 3 makes the whole
                    ' form read-only.
                    If Not (d.idEstado = 2 Or d.idEstado = 10 Or d.idEstado = 11) Then apCL.EstableceSoloLectura()

                    ' A null or empty DescripcionFaseUnica is filled from the related
                    ' Enumeraciones description, but only when idOtrasFases is set.
                    If d.DescripcionFaseUnica.NothingAVacio = "" AndAlso d.idOtrasFases IsNot Nothing Then
                        d.DescripcionFaseUnica = d.Enumeraciones.Descripcion
                    End If
            End Select

        Catch ex As Exception
            Comun.ErrorNoControladoApCL(apCL, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub
#End Region

#Region "Grid Arquitectos"
    Private Sub tvArqInter_InitNewRow(sender As Object, e As DevExpress.Xpf.Grid.InitNewRowEventArgs) Handles tvArqInter.InitNewRow
        'HACEMOS ESTA PARTE YA QUE SI NO SON NULL, NO COGE EL INSERT DEL TRIGGER.
        gcArqInter.SetCellValue(e.RowHandle, "PorcentajeDIREOBRA", 0)
        ' The six percentage columns set here start at 0. PorcentajePBASICO, PorcentajePEJECUCION
        ' and PorcentajeIntervencion are left untouched.
        gcArqInter.SetCellValue(e.RowHandle, "PorcentajeDIREEJEC", 0)
        gcArqInter.SetCellValue(e.RowHandle, "PorcentajeESSEBSS", 0)
        gcArqInter.SetCellValue(e.RowHandle, "PorcentajeCOOSS", 0)
        gcArqInter.SetCellValue(e.RowHandle, "PorcentajePROYECTO", 0)
        gcArqInter.SetCellValue(e.RowHandle, "PorcentajeFUNICA", 0)
    End Sub

#End Region

#Region "Grid Promotores"
    Private Sub tvPropiedades_InitNewRow(sender As Object, e As DevExpress.Xpf.Grid.InitNewRowEventArgs) Handles tvPropiedades.InitNewRow
        'HACEMOS ESTA PARTE YA QUE SI NO SON NULL, NO COGE EL INSERT DEL TRIGGER.
        gcPromotores.SetCellValue(e.RowHandle, "Participacion", 0)
    End Sub

#End Region

End Class
