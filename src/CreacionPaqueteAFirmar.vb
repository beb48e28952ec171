' Builds the ZIP package to be signed from a signed PDF, an optional attached PDF and an XML data
' file, showing a modal progress window while it works. Iniciar opens the window, which calls
' IniciarTareas on its background worker. Each AñadeAZip call reports back through ProgresoZip,
' which turns per-step progress into overall progress from the shared PasoActual, NumPasos and
' tpActual. Cancellation is checked between steps and inside the callback.
Imports System.ComponentModel
Imports System.IO
Imports PelroNix.ConvertidoresPKI
Imports coascrypt
Imports ComponentAce.Compression.Archiver
Imports bdCOASVD
Imports System.Windows
Imports tsWPF
Friend Class CreacionPaqueteAFirmar
    Implements IVentanaProgreso

    Dim PDFFirmado As String
    Dim PDFDocumentoAdjunto As String
    Dim XMLDatos As String
    Dim ZIPAFirmar As String

    ''' <summary>
    ''' Only stores the paths, and no file is touched until the progress window runs the tasks.
    ''' </summary>
    Public Sub New(PDFFirmado As String, PDFDocumentoAdjunto As String, XMLDatos As String, ZIPAFirmar As String)
        Me.ZIPAFirmar = ZIPAFirmar
        Me.PDFDocumentoAdjunto = PDFDocumentoAdjunto
        Me.XMLDatos = XMLDatos
        Me.PDFFirmado = PDFFirmado
    End Sub
    Public Sub Iniciar()
        VentanaProgreso = New tsWPF.VentanaProgreso
        VentanaProgreso.IVentana = Me
        CType(VentanaProgreso, Window).Title = "Generando paquete a firmar."
        ' ShowDialog blocks until the window closes, so the error message is read only after all
        ' tasks have ended.
        CType(VentanaProgreso, Window).ShowDialog()
        If VentanaProgreso.MensajeError <> "" Then DevExpress.Xpf.Core.DXMessageBox.Show(VentanaProgreso.MensajeError, "Atención")
    End Sub
    Dim worker As BackgroundWorker
    Dim VentanaProgreso As VentanaProgreso
    ''' <summary>
    ''' PasoActual, NumPasos and tpActual must be set before each AñadeAZip call, because
    ''' ProgresoZip reads them from the worker thread.
    ''' </summary>
    Dim PasoActual As Integer
    Dim NumPasos As Integer
    Dim tpActual As TareaProgreso
    Friend Cancelado As Boolean
    Friend ex As Exception
    Public Sub IniciarTareas(Worker As BackgroundWorker) Implements IVentanaProgreso.IniciarTareas
        Try
            Me.worker = Worker
            Dim NombreArchivo As String = Path.GetFileNameWithoutExtension(ZIPAFirmar)
            ' The step count stays 3 even without an attachment, so in that case progress jumps
            ' from about 33 to 66 when step 3 begins.
            NumPasos = 3
            PasoActual = 1
            tpActual = New TareaProgreso With {.id = PasoActual, .Descripcion = "Comprimiendo Documento Principal...", .FechaInicio = Now}
            ' Any file already at the target path is removed first, because every later step adds
            ' to that same archive path.
            If File.Exists(ZIPAFirmar) Then
                File.Delete(ZIPAFirmar)
            End If
            tsZIP.zip.AñadeAZip(ZIPAFirmar, PDFFirmado, Path.GetFileName(PDFFirmado), AddressOf ProgresoZip)

            If Not worker.CancellationPending Then
                ' The attachment is optional, and when it is missing PasoActual goes straight from
                ' 1 to 3.
                If File.Exists(PDFDocumentoAdjunto) Then
                    PasoActual = 2
                    tpActual = New TareaProgreso With {.id = PasoActual, .Descripcion = "Comprimiendo Documento Adjuntos...", .FechaInicio = Now}
                    tsZIP.zip.AñadeAZip(ZIPAFirmar, PDFDocumentoAdjunto, Path.GetFileName(PDFDocumentoAdjunto), AddressOf ProgresoZip)
                End If
            End If

            If Not worker.CancellationPending Then
                PasoActual = 3
                tpActual = New TareaProgreso With {.id = PasoActual, .Descripcion = "Comprimiendo Información del documento...", .FechaInicio = Now}
                tsZIP.zip.AñadeAZip(ZIPAFirmar, XMLDatos, Path.GetFileName(XMLDatos), AddressOf ProgresoZip)
            End If
        Catch ex As Exception
            ' The exception is kept in the field instead of being rethrown, so the remaining steps
            ' are skipped and the worker ends normally.
            Me.ex = ex
        End Try
    End Sub
    Private Sub ProgresoZip(ByVal sender As Object, ByVal progress As Double, ByVal timeElapsed As TimeSpan, ByVal timeLeft As TimeSpan, ByVal operation As ProcessOperation, ByVal progressPhase As ProgressPhase, ByRef cancel As Boolean)
        ' Each step owns an equal share of 0 to 100. Example: step 2 of 3 at 50% gives 33.33 +
        ' 16.67 = 50, rounded on assignment to the Integer.
        Dim pasocoml As Integer = (100 / NumPasos) * (PasoActual - 1) + (progress / NumPasos)
        ' The task record carries the step's own percentage, while the report carries the overall
        ' one.
        tpActual.Progreso = CInt(progress)
        worker.ReportProgress(pasocoml, tpActual)
        If worker.CancellationPending Then
            ' Setting the ByRef flag asks the archiver to stop the current compression.
            cancel = True
        End If
    End Sub

    Public Function Cancelar() As Boolean Implements IVentanaProgreso.Cancelar
        Cancelado = True
        Return True
    End Function


End Class
