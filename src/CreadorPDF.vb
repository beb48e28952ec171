Imports System.ComponentModel
Imports System.Windows
Imports tsWPF
''' <summary>
''' Generates a document's PDF with the SOLDEREL tool, driven by a modal progress window: the files of the
''' breakdown, in list order, are merged into the main PDF, and those of sections that are not stamped, with
''' the urgent-stamp request when the document asks for it, into the attachments PDF.
''' </summary>
Friend Class CreadorPDF
    Implements IVentanaProgreso

    ''' <summary>
    ''' Set once by the constructor and read later by IniciarTareas on the worker; FicheroPDF
    ''' receives the main merge and FicheroDA the attachments merge.
    ''' </summary>
    Dim Estructura As DesgloseDocumento
    Dim FicheroPDF As String
    Dim FicheroDA As String
    Dim Documento As bdCOASVD.Documentos

    Public Sub New(Estructura As DesgloseDocumento, FicheroPDF As String, FicheroDA As String, Documento As bdCOASVD.Documentos)
        Me.Estructura = Estructura
        Me.FicheroPDF = FicheroPDF
        Me.FicheroDA = FicheroDA
        Me.Documento = Documento
    End Sub
    ''' <summary>
    ''' ShowDialog blocks until the progress window closes, so when it returns, ex and Cancelado
    ''' already hold the outcome of the work the window ran through this object as its IVentana.
    ''' </summary>
    Public Sub Iniciar()
        VentanaProgreso = New tsWPF.VentanaProgreso
        VentanaProgreso.IVentana = Me
        CType(VentanaProgreso, Window).Title = "Generando documento PDF."
        CType(VentanaProgreso, Window).ShowDialog()
        ' A cancellation with no other error is turned into a TSException with code
        ' PROCESO_CANCELADO.GENERANDO_PDF, so callers only need to test ex.
        If Cancelado AndAlso ex Is Nothing Then ex = New PKICOAS.TSException("Proceso Cancelado", "PROCESO_CANCELADO.GENERANDO_PDF", Nothing)
        If VentanaProgreso.MensajeError <> "" Then DevExpress.Xpf.Core.DXMessageBox.Show(VentanaProgreso.MensajeError, "Atención")
    End Sub
    Dim VentanaProgreso As VentanaProgreso
    Dim Cancelado As Boolean
    ''' <summary>
    ''' Read by callers after Iniciar returns; it is set by the catch in IniciarTareas or by the
    ''' cancellation check in Iniciar.
    ''' </summary>
    Friend ex As Exception
    Public Sub IniciarTareas(Worker As BackgroundWorker) Implements IVentanaProgreso.IniciarTareas
        Try
            ' Elements with an empty RutaFichero are skipped entirely; of the rest, NoEsSellable
            ' ones go to the attachments and the others to the main PDF.
            Dim Ficheros = Estructura.Elementos.Where(Function(x) x.RutaFichero <> "").ToList
            Dim Adjuntos As List(Of String) = Ficheros.Where(Function(x) x.NoEsSellable).Select(Function(x) x.RutaFichero).ToList
            Worker.ReportProgress(0, New TareaProgreso With {.id = 1, .Descripcion = "Uniendo los ficheros del documento...", .FechaInicio = Now})
            TSpdfUtils.pdf.UnePdfs(Ficheros.Where(Function(x) Not x.NoEsSellable).Select(Function(x) x.RutaFichero).ToArray, FicheroPDF, True, True, , True)
            Dim Propiedades As New Hashtable
            ' Both properties store the same executing-assembly version string.
            Propiedades.Add("VERSIONES.CREADORPDF", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)
            Propiedades.Add("VERSIONES.EXE", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)
            TSpdfUtils.pdf.AñadePropiedadesAPdf(FicheroPDF, Propiedades)
            ' Cancellation is checked only here, after the main PDF is written, so a request
            ' during the attachment merge does not interrupt it.
            If Worker.CancellationPending Then Exit Sub

            If Documento.VisadoUrgente Then
                Dim Urgente As String = tsl5.Utilidades.ObtieneDirectorioAleatorio() & "\Solicitud Visado Urgente.pdf"
                Comun.GeneraPDFVisadoUrgente(Documento, Urgente)
                Adjuntos.Add(Urgente)
            End If
            ' With no attachments and no urgent request, FicheroDA is never written.
            If Adjuntos.Count > 0 Then
                Worker.ReportProgress(50, New TareaProgreso With {.id = 2, .Descripcion = "Uniendo la documentación adjunta...", .FechaInicio = Now})
                TSpdfUtils.pdf.UnePdfs(Adjuntos.ToArray, FicheroDA, True, True, , True)
            End If
        Catch ex As Exception
            ' The error is stored instead of rethrown because this runs on the worker thread;
            ' Iniciar's caller reads it.
            Me.ex = ex
        End Try
    End Sub

    ''' <summary>
    ''' Only records the flag and accepts the cancellation.
    ''' </summary>
    Public Function Cancelar() As Boolean Implements IVentanaProgreso.Cancelar
        Cancelado = True
        Return True
    End Function

End Class
