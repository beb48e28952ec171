Imports System.ComponentModel
Imports System.IO
Imports ComponentAce.Compression.Archiver
Imports bdCOASVD
Imports System.Windows
Imports tsWPF
''' <summary>
''' Packs the files of a sectioned or CFO document, one per filled section named after its section, and the
''' document's data XML into one archive, driven by a modal progress window like CreacionPaqueteAFirmar.
''' </summary>
Friend Class CreacionPaqueteDocumentoDesglosadoAFirmar
    Implements IVentanaProgreso

    Dim Documento As Documentos
    Dim ZIPAFirmar As String

    Public Sub New(bd As COASVDEntities, Documento As Documentos, ZIPAFirmar As String)
        Me.Documento = Documento
        Me.ZIPAFirmar = ZIPAFirmar
    End Sub
    ''' <summary>
    ''' ShowDialog blocks until the progress window closes; the window drives IniciarTareas through
    ''' its worker, and any MensajeError it gathers is shown afterwards.
    ''' </summary>
    Public Sub Iniciar()
        VentanaProgreso = New tsWPF.VentanaProgreso
        VentanaProgreso.IVentana = Me
        CType(VentanaProgreso, Window).Title = "Generando paquete a firmar."
        CType(VentanaProgreso, Window).ShowDialog()
        If VentanaProgreso.MensajeError <> "" Then DevExpress.Xpf.Core.DXMessageBox.Show(VentanaProgreso.MensajeError, "Atención")
    End Sub
    Dim worker As BackgroundWorker
    Dim VentanaProgreso As VentanaProgreso
    Dim PasoActual As Integer
    Dim NumPasos As Integer
    Dim tpActual As TareaProgreso
    Friend Cancelado As Boolean
    Friend ex As Exception
    ''' <summary>
    ''' Runs on the worker thread. NumPasos counts one step per file plus one for the XML. The old
    ''' archive is deleted so that files are appended to a fresh one. Exceptions are stored in ex
    ''' instead of being thrown.
    ''' </summary>
    Public Sub IniciarTareas(Worker As BackgroundWorker) Implements IVentanaProgreso.IniciarTareas
        Try
            Me.worker = Worker
            Dim Ficheros = (From x In Documento.FicherosDelDocumento Where x.NombreFichero.NothingAVacio <> "").ToList
            NumPasos = Ficheros.Count + 1
            If File.Exists(ZIPAFirmar) Then
                File.Delete(ZIPAFirmar)
            End If
            For Each fd In Ficheros
                If worker.CancellationPending Then Exit Sub
                PasoActual += 1
                tpActual = New TareaProgreso With {.id = PasoActual, .Descripcion = "Comprimiendo " & fd.Apartado & " " & fd.Descripcion & "...", .FechaInicio = Now}
                ' Each entry is named after its section, e.g. section "A1" and file
                ' "C:\x\plano.pdf" give "A1_plano.pdf", so equal file names in different sections
                ' do not collide.
                tsZIP.zip.AñadeAZip(ZIPAFirmar, fd.NombreFichero, fd.Apartado & "_" & Path.GetFileName(fd.NombreFichero), AddressOf ProgresoZip)
            Next

            If Not worker.CancellationPending Then
                PasoActual += 1
                tpActual = New TareaProgreso With {.id = PasoActual, .Descripcion = "Comprimiendo Información del documento...", .FechaInicio = Now}
                ' The data XML is written next to the archive with the same name and a .xml
                ' extension.
                Dim XMLDatos As String = Path.ChangeExtension(ZIPAFirmar, "xml")
                tsl5.Utilidades.Serializar(New DocumentoSerializable(Documento), XMLDatos, False)
                tsZIP.zip.AñadeAZip(ZIPAFirmar, XMLDatos, Path.GetFileName(XMLDatos), AddressOf ProgresoZip)
            End If
        Catch ex As Exception
            Me.ex = ex
        End Try
    End Sub
    Private Sub ProgresoZip(ByVal sender As Object, ByVal progress As Double, ByVal timeElapsed As TimeSpan, ByVal timeLeft As TimeSpan, ByVal operation As ProcessOperation, ByVal progressPhase As ProgressPhase, ByRef cancel As Boolean)
        ' Overall percent is finished steps plus the current step's share; for example, with 3
        ' steps, step 2 at 50% gives 33 + 17 = 50.
        Dim pasocoml As Integer = (100 / NumPasos) * (PasoActual - 1) + (progress / NumPasos)
        tpActual.Progreso = CInt(progress)
        worker.ReportProgress(pasocoml, tpActual)
        If worker.CancellationPending Then
            ' Setting the ByRef cancel flag stops the archiver in the middle of a file.
            cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Only sets a flag; the actual stopping depends on the worker's CancellationPending.
    ''' </summary>
    Public Function Cancelar() As Boolean Implements IVentanaProgreso.Cancelar
        Cancelado = True
        Return True
    End Function


End Class
