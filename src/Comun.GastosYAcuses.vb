Imports System.IO
Imports System.ServiceModel
Imports DevExpress.Xpf.Core
Imports bdCOASVD
Imports tsl5.Extensiones
Imports TSpdfUtils

Partial Public Class Comun

#Region "Constantes"

    ''' <summary>
    ''' Picks the service address in ObtieneWCFSolderelExterno: True uses the
    ''' ServicioSOLDERELInterno setting, False (the default) uses ServicioSOLDEREL.
    ''' </summary>
    Friend Shared DesdeSOLDEREL As Boolean


#End Region

    ''' <summary>
    ''' Returns the fee with VAT, rounded to two decimals. It is built from the page count of the
    ''' document's PDF, the per-page prices in Enumeraciones, the VAT rate in force at server time,
    ''' and a discount that applies when other documents of the same job already carry fees.
    ''' </summary>
    Friend Shared Function CalculaGastos(Documento As Documentos) As Double
        Try
            ''primero obtenemos las páginas
            Dim NumeroFichero As Integer = 1
            Dim Contextoc As bdCOASVD.COASVDEntities = Documento.ObtieneContexto
            ' OrderBy followed by Last takes the highest NumeroFichero; with no files the number
            ' stays 1.
            If Documento.FicherosColegiados.Any Then
                NumeroFichero = Documento.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last.NumeroFichero
            End If

            Dim NRL As String = ""
            ' Without an NRL the PDF name is just idDocumento with no suffix; otherwise it is NRL,
            ' an underscore and the file number padded to three digits, e.g. NRL "X" and file 7
            ' give "X_007".
            If Documento.NRL.NothingAVacio = "" Then
                NRL = Documento.idDocumento
            Else
                NRL = Documento.NRL & "_" & NumeroFichero.ToString.PadLeft(3, "0"c)
            End If

            'obtenemos las páginas del documento
            Dim Archivo As String = cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & NRL & ".pdf"

            If Not File.Exists(Archivo) Then
                Throw New Exception("Genere o asigne primero el documento pdf")
            End If
            Dim NumPaginas = pdf.ObtieneNumeroPaginasPDF(Archivo)


            Dim TipoDocumento = Documento.TiposDocumentos

            ' Each lookup uses First, so a missing enumeration code throws. NumPagGratis pages are
            ' covered by ImporteBase1, and every page beyond that adds ImporteBase.
            Dim NumPagGratis As Integer = (From e In Contextoc.Enumeraciones Where e.Codigo = "CAL.NUMPAGI" Select e.ValorNumerico1).First
            Dim ImporteBase1 As Double = (From e In Contextoc.Enumeraciones Where e.Codigo = "CAL.PRPAGI" Select e.ValorNumerico1).First
            Dim ImporteBase As Double = (From e In Contextoc.Enumeraciones Where e.Codigo = "CAL.PRPAGA" Select e.ValorNumerico1).First

            Dim t As Date = bdCOASVD.Utilidades.AhoraSqlServer(Contextoc)


            ' The rate is the IVA entry with the latest Fecha1 not after server time t, so a
            ' future-dated rate only takes effect once its date is reached.
            Dim tipoiva = (From e In Contextoc.Enumeraciones Where e.GruposEnumeraciones.Grupo = "IVA" And e.Fecha1 <= t Order By e.Fecha1 Descending).First.ValorNumerico1

            ' A rate of 21 gives a factor of 1.21.
            Dim RecargoIva As Double = 1 + tipoiva / 100

            Dim porcgratis As Single = 1

            ' The discount only applies when some other document of the same job already has
            ' ImporteGastos above zero; a percentage of 25 gives a factor of 0.75.
            If TipoDocumento.PorcentajeSubvencionSucesivos > 0 Then
                Dim conta As Integer = Contextoc.Documentos.Where(Function(d) d.idTrabajo = Documento.idTrabajo And d.idDocumento <> Documento.idDocumento And d.ImporteGastos > 0).Count
                If conta > 0 Then porcgratis = (100 - TipoDocumento.PorcentajeSubvencionSucesivos) / 100
            End If

            Dim importedetrabajadores As Double = 0
            ' A non-empty UsuarioSOLDEREL adds 10 to the base before the discount and VAT are
            ' applied.
            If UsuarioSOLDEREL <> "" Then ''mirar promoción
                importedetrabajadores = 10
            End If
            Select Case TipoDocumento.GruposTrabajo.Codigo
                Case "G2" ' sitgi
                    If Documento.Trabajos.AprobacionAdministrativa Then
                        Return 0
                    End If
                    ' The fee is the page price capped by Importe. For example, 10 free pages,
                    ' ImporteBase1 20, ImporteBase 0.5 and 30 pages give 20 + 20 × 0.5 = 30; an
                    ' Importe of 25 caps this at 25, and a VAT factor of 1.21 gives 30.25.
                    Return Math.Round((Math.Min(CDbl(TipoDocumento.Importe), CDbl(IIf(NumPaginas <= NumPagGratis, ImporteBase1, ImporteBase1 + (NumPaginas - NumPagGratis) * ImporteBase))) + importedetrabajadores) * porcgratis * RecargoIva, 2)
                Case Else
                    ' TipoImporte is matched by its text, and any unlisted value yields 0.
                    Select Case TipoDocumento.TipoImporte.ToString
                        Case "SIN CALCULO"
                            Return 0
                        Case "FIJO"
                            ' A fixed fee ignores the page count entirely.
                            Return Math.Round((CDbl(TipoDocumento.Importe) + importedetrabajadores) * porcgratis * RecargoIva, 2)
                        Case "MAXIMO"
                            Return Math.Round((Math.Min(CDbl(TipoDocumento.Importe), CDbl(IIf(NumPaginas <= NumPagGratis, ImporteBase1, ImporteBase1 + (NumPaginas - NumPagGratis) * ImporteBase))) + importedetrabajadores) * porcgratis * RecargoIva, 2)
                        Case Else
                            Return 0
                    End Select
            End Select
        Catch ex As Exception
            ' A bare Throw keeps the original stack trace.
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Opens the cached PDF when it exists. Otherwise it writes the stored bytes to a .ar file
    ''' beside it and extracts that file, then opens acusepdf, so the extraction is relied on to
    ''' produce the PDF at that path. The name uses the same NRL_NNN pattern as CalculaGastos.
    ''' </summary>
    Public Shared Sub AbreAcuseRecibo(fc As FicherosColegiados)
        ''función que abre el acuse de recibo.

        Dim MsgError As String = ""
        Dim ConexionLocal = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
        Try
            Dim acusepdf = cap.RutaDatos & "ACUSES_DOCUMENTOS_RECIBIDOS\" & fc.Documentos.NRL & "_" & fc.NumeroFichero.ToString.PadLeft(3, "0"c) & ".pdf"
            Dim acusear = Path.ChangeExtension(acusepdf, "ar")

            If Not Directory.Exists(cap.RutaDatos & "ACUSES_DOCUMENTOS_RECIBIDOS\") Then Directory.CreateDirectory(cap.RutaDatos & "ACUSES_DOCUMENTOS_RECIBIDOS\")

            If Not File.Exists(acusepdf) Then
                ' A leftover .ar file is removed before the stored bytes are written again.
                If File.Exists(acusear) Then File.Delete(acusear)
                If fc.Ficheros Is Nothing Then
                    DXMessageBox.Show("Acuse de recibo no disponible para este documento.", "Atención")
                Else
                    PKICOAS.UtilsBArray.Array2Fichero(fc.Ficheros.Fichero, "", acusear, False)
                    EnlacePKI.ExtraeContenidoDeFicheroAr(acusear)
                    Process.Start(acusepdf)
                End If
            Else
                Process.Start(acusepdf)
            End If
        Catch ex As Exception
            ' Errors are shown to the user and not rethrown; the connection is disposed after this
            ' block.
            DXMessageBox.Show(ex.Message, "Error")
        End Try
        ConexionLocal.Dispose()

    End Sub

    ''' <summary>
    ''' Works like AbreAcuseRecibo, but uses the ACUSES_VISADOS_RECIBIDOS folder, a name of NRL with
    ''' no file number, and the .avr extension.
    ''' </summary>
    Public Shared Sub AbreAcuseVisadoRecibido(fc As FicherosColegio)
        Dim MsgError As String = ""
        Dim ConexionLocal = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
        Try
            Dim acusepdf = cap.RutaDatos & "ACUSES_VISADOS_RECIBIDOS\" & fc.Documentos.NRL & ".pdf"
            Dim acusear = Path.ChangeExtension(acusepdf, "avr")


            If Not Directory.Exists(cap.RutaDatos & "ACUSES_VISADOS_RECIBIDOS\") Then Directory.CreateDirectory(cap.RutaDatos & "ACUSES_VISADOS_RECIBIDOS\")

            If Not File.Exists(acusepdf) Then
                If File.Exists(acusear) Then File.Delete(acusear)
                If fc.Ficheros Is Nothing Then
                    DXMessageBox.Show("Acuse de visado recibido no disponible para este documento.", "Atención")
                Else
                    PKICOAS.UtilsBArray.Array2Fichero(fc.Ficheros.Fichero, "", acusear, False)
                    EnlacePKI.ExtraeContenidoDeFicheroAvr(acusear)
                    Process.Start(acusepdf)
                End If
            Else
                Process.Start(acusepdf)
            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
        ConexionLocal.Dispose()

    End Sub

    ''' <summary>
    ''' Appends one line per call in the form: server time | working set and private memory, each
    ''' padded to 20 | message. Every error is swallowed, including a failed Close when sw was never
    ''' opened.
    ''' </summary>
    Friend Shared Sub Anadelogtxt(Mensaje As String, FicheroLog As String)
        Dim sw As StreamWriter = Nothing
        Try
            ' Replacing CRLF keeps each entry on a single line; lone LF characters are left as
            ' they are.
            Mensaje = Mensaje.Replace(vbCrLf, "---")

            If File.Exists(FicheroLog) Then
                sw = File.AppendText(FicheroLog)
            Else
                sw = File.CreateText(FicheroLog)
            End If
            Mensaje = bdCOASVD.Utilidades.AhoraSqlServer(Nothing).ToString & "|" &
                     "Ws: " & Process.GetCurrentProcess.WorkingSet64.ToString.PadLeft(20) & " PMS: " & Process.GetCurrentProcess.PrivateMemorySize64.ToString.PadLeft(20) & "|" &
                     Mensaje

            sw.WriteLine(Mensaje)
        Catch ex As Exception
        Finally
            Try
                sw.Close()
            Catch
            End Try
        End Try
    End Sub

    Friend Shared Function ObtieneWCFSolderelExterno() As ServicioWCFSolderelExterno.WCFSolderelExternoClient

        Dim EndPoint As String
        If DesdeSOLDEREL Then
            EndPoint = My.Settings.ServicioSOLDERELInterno
        Else
            EndPoint = My.Settings.ServicioSOLDEREL
        End If

        ' The binding is built in code: plain HTTP with no security and a 2 MiB (2 × 1024 × 1024)
        ' receive limit, so larger replies fail.
        Dim daBindingLibre As New BasicHttpBinding
        daBindingLibre.Security.Mode = BasicHttpSecurityMode.None
        daBindingLibre.MaxReceivedMessageSize = 2097152

        Dim endpointLibre As New EndpointAddress(EndPoint)
        Return New ServicioWCFSolderelExterno.WCFSolderelExternoClient(daBindingLibre, endpointLibre)

    End Function

End Class
