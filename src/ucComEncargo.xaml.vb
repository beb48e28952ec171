Imports System.Data.EntityClient
Imports bdCOASVD
Imports tsWPF
Imports bdLocalVD
Imports DevExpress.Xpf.Core
Imports System.ComponentModel.DataAnnotations
Imports System.Text.Json
Imports System.Data.Entity.Core.Common.CommandTrees.ExpressionBuilder
Imports bd = System.Data.Entity
Imports System.Windows.Controls
Imports DevExpress.Xpf.Bars
Imports DevExpress.DataProcessing
Imports PelroNix.Calidad
Imports System.Data.Entity.Validation
Imports tsLIBpdfa3
Imports ZipForge
Imports bdSOLDERELAcuse

Partial Public Class ucComEncargo
    Inherits System.Windows.Controls.UserControl
    Implements IApCabLin

    Friend apclTR As ApCabLin
    Private bd As COASVDEntities


    Private WithEvents apCL As ApCabLin

    Friend idTr As Integer

    ''' <summary>
    ''' Shared, so every instance of this control reads and writes the same progress value.
    ''' </summary>
    Private Shared Progreso As Double

    Protected Friend dt As System.Windows.Threading.DispatcherTimer
    Friend disp As System.Windows.Threading.Dispatcher

    Private FirmanteActual As String

    Private btEnviar As New DevExpress.Xpf.Bars.BarButtonItem
    Private Bloqueo = New Object, Firmando As Boolean

    Friend WithEvents ComEncargo As ucComEncargo
    Friend WithEvents contenido As System.Windows.Controls.Grid
    Friend WithEvents LayoutControl1 As DevExpress.Xpf.LayoutControl.LayoutControl
    Friend WithEvents lgDatosIdentificativos As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents teDescripcion As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents teNRL As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents teNED As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents FechaCreacionDocumento As DevExpress.Xpf.Editors.DateEdit
    Friend WithEvents tbEstado As System.Windows.Controls.TextBlock
    Friend WithEvents lgLocalizacion As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents cbTipoDomicilio As DevExpress.Xpf.Editors.ComboBoxEdit
    Friend WithEvents LayoutItem8 As tsWPF.tsLayoutItem
    Friend WithEvents TextEdit3 As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents teCodigoPostal As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tePoblacion As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents teProvincia As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lgDatosEconomicos As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents DXTab As DevExpress.Xpf.Core.DXTabControl
    Friend WithEvents gcArqInter As tsWPF.tsGridControl
    Friend WithEvents tvArqInter As tsWPF.tsTableView
    Friend WithEvents cbColegiado As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings
    Friend WithEvents cbTipoIntervencion As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings
    Friend WithEvents beNIFSdadTmp As DevExpress.Xpf.Editors.Settings.ButtonEditSettings
    Friend WithEvents beOtrasFases As DevExpress.Xpf.Editors.ButtonEdit
    Friend WithEvents biCancelarOtrasFases As DevExpress.Xpf.Editors.ButtonInfo
    Friend WithEvents gcPromotores As tsWPF.tsGridControl
    Friend WithEvents tvPropiedades As tsWPF.tsTableView
    Friend WithEvents cbPropiedades As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings
    Friend WithEvents gcColaboradores As tsWPF.tsGridControl
    Friend WithEvents tvColaboradores As tsWPF.tsTableView
    Friend WithEvents cbColaboradores As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings
    Friend WithEvents RutaDocumentoAdjunto As DevExpress.Xpf.Editors.ButtonEdit
    Friend WithEvents biVerFicheroEscaneado As DevExpress.Xpf.Editors.ButtonInfo
    Friend WithEvents gcFirmas As tsWPF.tsGridControl
    Friend WithEvents tvFirmas As tsWPF.tsTableView
    Friend WithEvents gcficheroscolegiados As tsWPF.tsGridControl
    Friend WithEvents tvficheroscolegiados As tsWPF.tsTableView
    Friend WithEvents gcFicherosColegio As tsWPF.tsGridControl

    Sub New(ByVal idTrabajo As Integer)
        ' Assigned before InitializeComponent, so anything that runs while the designer content
        ' loads already sees idTr.
        idTr = idTrabajo

        ' Esta llamada es exigida por el diseñador.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Deletion guard: a notification with any file already sent to SOLDEREL must not be deleted.
    ''' </summary>
    Private Sub apCL_AntesEliminar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable) Handles apCL.AntesEliminar
        'No se puede eliminar una comunicación ya enviada
        Dim bd As COASVDEntities = NuevaConexion(dcn.BasesDatos(0), False)

        ' The header's data context is the document being deleted.
        Dim documento As Documentos = apCL.DataContext

        ' Queries a separate connection opened just for this check, so the sent state comes from
        ' the database and not from unsaved edits on screen. The document must already be stored,
        ' because First throws when no row matches. One file with FechaEnvio set is enough to
        ' block the delete; a document with no files passes.
        If bd.Documentos.First(Function(x) x.idDocumento = documento.idDocumento).FicherosColegiados.Any(Function(y) y.FechaEnvio.HasValue) Then
            ' Cancelar is ByRef, so the caller raising AntesEliminar sees this value;
            ' MensajesError is left untouched.
            Cancelar = True

            DXMessageBox.Show("No se puede eliminar un comunicación ya enviada al SOLDEREL", "Atención")
        End If
    End Sub

End Class
