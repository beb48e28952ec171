' Opens or saves a locally stored PDF that belongs to a FicherosColegio record. When the file is
' not on disk, it asks for a download instead. Both methods follow the same path: look up the
' record, build a path under cap.RutaDatos and check the disk. If the file is there, they open it
' or copy it; if not, they look for a pending request in FicherosColegioSolicitados, add one if
' the user agrees, and call Recepcion.Recibir. The NOTAS_VISADO method can also rebuild the PDF
' from a signed .nvf file first. When a hash mismatch is reported, the local file is deleted and
' the download is requested again.
Imports System.IO
Imports PKICOAS.PKI_SOLDEREL
Imports System.IO.Compression
Imports TSpdf.pdfx.text.pdf

Imports tsUtilsPDF
Imports System.Data.Objects.DataClasses
Imports System.Data.Objects
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows
Imports System.ServiceModel
Imports bdCOASVD.Utilidades
Imports DevExpress.Xpf.Editors
Imports PKICOAS.TSException
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.PivotGrid
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.NavBar
Imports System.Data.Common
Imports Microsoft.Win32
Imports DevExpress.Xpf.Grid.DragDrop
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Bars
Imports DevExpress.Pdf
Imports DevExpress.Pdf.Printing
Imports DevExpress.Printing.Core
Imports System.Drawing.Printing
Imports DevExpress.Mvvm
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.XtraEditors.Filtering

Imports DevExpress.Xpf.Dialogs
Imports DevExpress.Xpo.DB.Helpers
Imports DevExpress.Xpf.Ribbon
Imports ZipForge
Imports System.Net.Security
Imports System.ServiceModel.Security
Imports System.Security.Cryptography
Imports System.Web
Imports System.Drawing.Imaging
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Interop
Imports DevExpress.Office.Drawing
Imports DevExpress.Office.Model
Imports System.Net.Mail
Imports System.Text.Json
Imports DevExpress.Office.History
Imports System.Runtime.Serialization.Formatters.Binary
Imports FluentFTP

Partial Public Class Comun

    ''' <summary>
    ''' Uses the PDF on disk if it exists; otherwise it extracts the PDF from the .nvf file;
    ''' otherwise it starts a download request. The First query sits outside the Try, so an unknown
    ''' idFicheroColegio throws to the caller instead of showing a message.
    ''' </summary>
    Friend Shared Sub AbreNotaVisado(bd As bdCOASVD.COASVDEntities, idFicheroColegio As Integer, Optional GuardarComo As Boolean = False)
        ' Holds the path that the Catch deletes on a hash mismatch. It is set only when the PDF is
        ' missing, so it stays empty when the PDF was already on disk.
        Dim c As String = ""
        Dim nf = (From x In bd.FicherosColegio Where x.idFicheroColegio = idFicheroColegio).First
        Try

            ' Example: NombreFichero "N1" gives RutaDatos + "NOTAS_VISADO\N1.pdf", and the signed
            ' file is looked for as "N1.nvf" in the same folder.
            Dim rutaFicheroPDF As String = cap.RutaDatos + "NOTAS_VISADO\" + nf.NombreFichero + ".pdf"
            Dim MostrarFichero As Boolean = True
            If Not File.Exists(cap.RutaDatos + "NOTAS_VISADO\" + nf.NombreFichero + ".pdf") Then
                Dim rutaF As String = cap.RutaDatos + "NOTAS_VISADO\" + nf.NombreFichero + ".nvf"
                c = rutaF
                If File.Exists(rutaF) Then
                    ' Writes the PDF to rutaFicheroPDF from the signed file. MostrarFichero stays
                    ' True, so the new PDF is opened in this same call. A hash failure here raises
                    ' the exception that the Catch handles.
                    LeerFichFirmadoSinValidarFirmas(rutaF, rutaFicheroPDF, Nothing, Nothing, True, True)
                Else
                    ' A request counts as pending when it is for this file and idColegiado and has
                    ' neither FechaDescarga nor FechaCancelacion. If one exists, no second row is
                    ' added and Recepcion.Recibir is simply called again.
                    If (From x In bd.FicherosColegioSolicitados Where x.idFicheroColegio = idFicheroColegio And
                        x.idColegiado = idColegiado And
                        x.FechaDescarga = Nothing And x.FechaCancelacion = Nothing).Count > 0 Then
                        Recepcion.Recibir(Nothing, False)
                        DevExpress.Xpf.Core.DXMessageBox.Show("El documento podrá ser visualizado cuando haya finalizado su descarga. Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                        MostrarFichero = False
                    Else
                        Dim result As MessageBoxResult = DevExpress.Xpf.Core.DXMessageBox.Show("El documento no está descargado. ¿Desea Descargarlo?", "Atención", MessageBoxButton.YesNo)
                        If result = System.Windows.MessageBoxResult.Yes Then
                            ' The request gets the time from AhoraSqlServer(bd) and is committed
                            ' with SaveChanges before Recepcion.Recibir is called.
                            Dim fcs As bdCOASVD.FicherosColegioSolicitados = New bdCOASVD.FicherosColegioSolicitados With {.FechaSolicitud = AhoraSqlServer(bd), .idColegiado = idColegiado, .idFicheroColegio = nf.idFicheroColegio}
                            bd.FicherosColegioSolicitados.AddObject(fcs)
                            bd.SaveChanges()
                            Recepcion.Recibir(Nothing, False)
                            DevExpress.Xpf.Core.DXMessageBox.Show("El documento podrá ser visualizado cuando haya sido descargado. Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                        End If
                        ' Whether the user answers Yes or No, nothing is shown in this call. The
                        ' document can only open on a later call, once the PDF exists on disk.
                        MostrarFichero = False
                    End If
                End If
            End If
            If MostrarFichero Then
                If GuardarComo Then
                    Dim sfd As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog
                    sfd.FileName = nf.NombreFichero
                    sfd.Filter = "Fichero PDF|*.pdf"
                    sfd.DefaultExt = ".pdf"
                    ' ShowDialog returns a nullable Boolean, and an unset value counts as false
                    ' here, so cancelling the dialog copies nothing. File.Copy overwrites a file
                    ' that already exists at the target.
                    If sfd.ShowDialog() Then
                        File.Copy(rutaFicheroPDF, sfd.FileName, True)
                    End If
                Else
                    ' Opens the PDF with whatever program the system links to .pdf files.
                    Process.Start(rutaFicheroPDF)
                End If
            End If
        Catch ex As Exception
            ' Exceptions that match "PROCESO_CANCELADO.*" are swallowed without any message.
            If Not TSException.Es(ex, "PROCESO_CANCELADO.*") Then
                If TSException.Es(ex, "ERROR.NO_COINCIDE_HASH") Then
                    ' Deletes the .nvf and records a new request so the file is fetched again.
                    ' Unlike the earlier branches, this one does not call Recepcion.Recibir.
                    File.Delete(c)

                    Dim fcs As bdCOASVD.FicherosColegioSolicitados = New bdCOASVD.FicherosColegioSolicitados With {.FechaSolicitud = AhoraSqlServer(bd), .idColegiado = idColegiado, .idFicheroColegio = nf.idFicheroColegio}
                    bd.FicherosColegioSolicitados.AddObject(fcs)
                    bd.SaveChanges()
                    DevExpress.Xpf.Core.DXMessageBox.Show("El fichero recibido está corrupto. Se volverá a descargar. Podrá ser visualizado cuando haya sido descargado, si vuelve a recibir este mensaje, póngase en contacto con el Dep. de Informática del SOLDEREL. Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                Else
                    DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as AbreNotaVisado, but for the AVISOS_COBRO folder and with no signed-file step. A
    ''' missing PDF always goes straight to the pending-request check. The First query is also
    ''' outside the Try here.
    ''' </summary>
    Friend Shared Sub AbreAvisoCobro(bd As bdCOASVD.COASVDEntities, idFicheroColegio As Integer, Optional GuardarComo As Boolean = False)
        Dim c As String = ""
        Dim nf = (From x In bd.FicherosColegio Where x.idFicheroColegio = idFicheroColegio).First
        Try

            Dim rutaFicheroPDF As String = cap.RutaDatos + "AVISOS_COBRO\" + nf.NombreFichero + ".pdf"
            ' Here c is set at once to the PDF path, so on a hash mismatch the Catch deletes the
            ' PDF itself.
            c = rutaFicheroPDF
            Dim MostrarFichero As Boolean = True
            If Not File.Exists(cap.RutaDatos + "AVISOS_COBRO\" + nf.NombreFichero + ".pdf") Then
                ' Same pending rule as in AbreNotaVisado: the request matches this file and
                ' idColegiado and has no download or cancellation date. Finding one means no
                ' duplicate row is added.
                If (From x In bd.FicherosColegioSolicitados Where x.idFicheroColegio = idFicheroColegio And
                    x.idColegiado = idColegiado And
                    x.FechaDescarga = Nothing And x.FechaCancelacion = Nothing).Count > 0 Then
                    Recepcion.Recibir(Nothing, False)
                    DevExpress.Xpf.Core.DXMessageBox.Show("El documento podrá ser visualizado cuando haya finalizado su descarga. Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                    MostrarFichero = False
                Else
                    Dim result As MessageBoxResult = DevExpress.Xpf.Core.DXMessageBox.Show("El documento no está descargado. ¿Desea Descargarlo?", "Atención", MessageBoxButton.YesNo)
                    If result = System.Windows.MessageBoxResult.Yes Then
                        ' The new request is saved with SaveChanges before Recepcion.Recibir runs.
                        Dim fcs As bdCOASVD.FicherosColegioSolicitados = New bdCOASVD.FicherosColegioSolicitados With {.FechaSolicitud = AhoraSqlServer(bd), .idColegiado = idColegiado, .idFicheroColegio = nf.idFicheroColegio}
                        bd.FicherosColegioSolicitados.AddObject(fcs)
                        bd.SaveChanges()
                        Recepcion.Recibir(Nothing, False)
                        DevExpress.Xpf.Core.DXMessageBox.Show("El documento podrá ser visualizado cuando haya sido descargado. Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                    End If
                    ' Set on both answers, so a missing PDF never opens in this call.
                    MostrarFichero = False
                End If
            End If
            If MostrarFichero Then
                If GuardarComo Then
                    Dim sfd As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog
                    sfd.FileName = nf.NombreFichero
                    sfd.Filter = "Fichero PDF|*.pdf"
                    sfd.DefaultExt = ".pdf"
                    ' Cancelling or closing the dialog leaves the nullable result unset, which
                    ' counts as false, so nothing is copied.
                    If sfd.ShowDialog() Then
                        File.Copy(rutaFicheroPDF, sfd.FileName, True)
                    End If
                Else
                    Process.Start(rutaFicheroPDF)
                End If
            End If
        Catch ex As Exception
            ' Cancellation exceptions end the method without a message. Any other exception that
            ' is not a hash mismatch shows its own message.
            If Not TSException.Es(ex, "PROCESO_CANCELADO.*") Then
                If TSException.Es(ex, "ERROR.NO_COINCIDE_HASH") Then
                    ' Deletes the PDF and adds a new request so it is downloaded again.
                    ' Recepcion.Recibir is not called on this path.
                    File.Delete(c)

                    Dim fcs As bdCOASVD.FicherosColegioSolicitados = New bdCOASVD.FicherosColegioSolicitados With {.FechaSolicitud = AhoraSqlServer(bd), .idColegiado = idColegiado, .idFicheroColegio = nf.idFicheroColegio}
                    bd.FicherosColegioSolicitados.AddObject(fcs)
                    bd.SaveChanges()
                    DevExpress.Xpf.Core.DXMessageBox.Show("El fichero recibido está corrupto. Se volverá a descargar. Podrá ser visualizado cuando haya sido descargado, si vuelve a recibir este mensaje, póngase en contacto con el Dep. de Informática del SOLDEREL. Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                Else
                    DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
                End If
            End If
        End Try
    End Sub


End Class
