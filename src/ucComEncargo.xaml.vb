' User control for one work order, built from the work id passed to its constructor. After
' designer initialisation it pulls the grid editor settings out of the grids' resources. It also
' handles the cab/line helper's pre-delete event: the document is looked up again in a fresh
' database context, and deletion is cancelled once any of its files has been sent.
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


    ''' <summary>
    ''' WithEvents lets apCL_AntesEliminar handle this helper's AntesEliminar event, and the handler
    ''' reads the current document from the helper's DataContext.
    ''' </summary>
    Private WithEvents apCL As ApCabLin

    Friend idTr As Integer

    Private Shared Progreso As Double

    Protected Friend dt As System.Windows.Threading.DispatcherTimer
    Friend disp As System.Windows.Threading.Dispatcher

    Private FirmanteActual As String

    Private btEnviar As New DevExpress.Xpf.Bars.BarButtonItem
    Private Bloqueo = New Object, Firmando As Boolean

    Friend WithEvents cbColegiado As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings
    Friend WithEvents cbTipoIntervencion As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings
    Friend WithEvents beNIFSdadTmp As DevExpress.Xpf.Editors.Settings.ButtonEditSettings
    Friend WithEvents cbPropiedades As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings
    Friend WithEvents cbColaboradores As DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    Sub New(ByVal idTrabajo As Integer)
        idTr = idTrabajo

        ' Esta llamada es exigida por el diseñador.
        InitializeComponent()
        ' Resources get no generated field: the code reaches them through these.
        cbColegiado = gcArqInter.Resources("cbColegiado") : cbTipoIntervencion = gcArqInter.Resources("cbTipoIntervencion")
        beNIFSdadTmp = gcArqInter.Resources("beNIFSdadTmp")
        ' The keys live in the resources of different grids, so each lookup must use the grid that
        ' defines that key.
        cbPropiedades = gcPromotores.Resources("cbPropiedades") : cbColaboradores = gcColaboradores.Resources("cbColaboradores")

    End Sub

    ''' <summary>
    ''' Deletion guard: a notification with any file already sent to SOLDEREL must not be deleted.
    ''' </summary>
    Private Sub apCL_AntesEliminar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable) Handles apCL.AntesEliminar
        'No se puede eliminar una comunicación ya enviada
        Using bd As COASVDEntities = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)

            ' Only idDocumento is taken from this bound entity, to find the same row again in the
            ' short-lived context opened above.
            Dim documento As Documentos = apCL.DataContext

            ' The check uses the freshly loaded row, not the bound one. A single file with a
            ' FechaEnvio value is enough to cancel, and First throws if the document no longer
            ' exists.
            If bd.Documentos.First(Function(x) x.idDocumento = documento.idDocumento).FicherosColegiados.Any(Function(y) y.FechaEnvio.HasValue) Then
                ' Cancelar is ByRef, so setting it tells the raising helper to abandon the
                ' deletion.
                Cancelar = True

                DXMessageBox.Show("No se puede eliminar un comunicación ya enviada al SOLDEREL", "Atención")
            End If
        End Using
    End Sub

End Class
