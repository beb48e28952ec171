' Opens or saves documents and invoices that belong to a FicherosColegio record. When only a
' signed or encrypted copy is on disk, it first recovers the readable content from that copy. Both
' methods look up the record by id and build every path from the data folder plus the record's
' NombreFichero. They then try, in order, the plain file, the signed container, and, for documents
' only, the encrypted .fvce copy. When no copy is on disk, they either report a pending download
' or ask the user and insert a FicherosColegioSolicitados row stamped with the server time. A copy
' found corrupt on opening is deleted and requested again.
Imports bdCOASVD
Imports System.IO
Imports PKICOAS
Imports TSZIP
Imports System.Windows
Imports System.Data.Objects
Imports System.Linq.Expressions

Partial Public Class Comun

    '******************************************************************************************************************************
    ' Identificador del colegiado que accede
    '******************************************************************************************************************************

    ''' <summary>Procesa el fichero colegio indicado:
    ''' 1-- busca el id de ficheroscolegio para saber el nombre del fichero firmado
    ''' 2-- extrae el pdf del fichero firmado y lo abre en el navegador de documentos.
    ''' </summary>
    ''' <param name="idFicheroColegio">idFicheroColegio del documento a abrir</param>
    Friend Shared Sub AbreFicheroColegio(ByVal idFicheroColegio As Integer, Optional ByVal GuardarComo As Boolean = False)

        ' The connection is created only when the id is positive and is released in the Finally
        ' block. Otherwise it stays Nothing, which the Finally check allows for.
        Dim bd As COASVDEntities

        Dim FicherosColegio As FicherosColegio
        Dim RutaFichFirmado As String
        Dim RutaFichPDF As String
        Dim RutaFichZip As String
        Dim RutaFichTemp As String

        ' Set before the Try because the outer handler uses it. It holds the .fvce path only once
        ' that branch has been reached.
        RutaFichTemp = ""
        Try

            ' An id of zero or less does nothing: no query and no dialog.
            If idFicheroColegio > 0 Then

                bd = Utilidades.NuevaConexion(Utilidades.bdSOLDEREL, False)

                ' First throws when no row matches the id. That exception reaches the outer
                ' handler, which logs it and shows its message.
                FicherosColegio = (From c In bd.FicherosColegio Where c.idFicheroColegio = idFicheroColegio).First

                ' Every local copy shares the NombreFichero base name. For example, the name "A1"
                ' gives RutaDatos & "DOCUMENTOS_SOLDEREL\A1.fir", plus ".pdf", ".zip" and ".fvce".
                RutaFichFirmado = cap.RutaDatos & "DOCUMENTOS_SOLDEREL\" & FicherosColegio.NombreFichero & ".fir"

                'Si somos colegiado y tenemos el prespuesto pdf o zip en el directorio de datos lo abrimos
                RutaFichPDF = cap.RutaDatos & "DOCUMENTOS_SOLDEREL\" & FicherosColegio.NombreFichero & ".pdf"
                RutaFichZip = cap.RutaDatos & "DOCUMENTOS_SOLDEREL\" & FicherosColegio.NombreFichero & ".zip"
                ' Every branch that cannot show a file now clears this flag: a pending download, a
                ' new request, or the certificate prompt. So the final open or save step runs only
                ' when a local .pdf or .zip is expected.
                Dim ArrancarAdobe As Boolean = True
                ' An existing .pdf or .zip wins. The signed and encrypted copies are consulted
                ' only when neither plain file exists.
                If (Not File.Exists(RutaFichPDF)) And (Not File.Exists(RutaFichZip)) Then
                    If File.Exists(RutaFichFirmado) Then
                        Try
                            ' The returned path replaces RutaFichPDF, so the later File.Exists
                            ' check chooses between this path and the .zip path.
                            RutaFichPDF = EnlacePKI.ExtraeContenidoDeFicheroFir(RutaFichFirmado, True)

                        Catch ex As Exception
                            ' Every extraction failure is rewrapped with the
                            ' FICHERO_FIRMADO_INCORRECTO code. The outer handler then deletes the
                            ' .fir and requests it again.
                            Throw New TSException("Error el fichero firmado no es correcto", ex, "ERROR.FICHERO_FIRMADO_INCORRECTO", Nothing)
                        End Try
                    Else

                        ' The encrypted copy is tried only when no .fir exists.
                        RutaFichTemp = cap.RutaDatos & "DOCUMENTOS_SOLDEREL\" & FicherosColegio.NombreFichero & ".fvce"
                        If File.Exists(RutaFichTemp) Then
                            Try

                                ' RutaFichPDF is not updated here. If this call succeeds,
                                ' ArrancarAdobe stays True and the final step uses whichever of
                                ' the .pdf or .zip paths exists.
                                EnlacePKI.ExtraeContenidoDeFicherofvce(bd, RutaFichTemp, FicherosColegio)

                            Catch exTS As PKICOAS.TSException

                                ' A missing certificate is handled on the spot. On Yes, the .fvce
                                ' is deleted and a fresh download is requested; on No, nothing
                                ' more happens. In both cases the file is not opened.
                                If exTS.Es("CERTIFICADO_NO_ENCONTRADO") Then
                                    If DevExpress.Xpf.Core.DXMessageBox.Show("El documento fue encriptado con un certificado no disponible en este equipo. ¿Desea volver a descargar el documento encriptado con el último certificado activado?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                                        File.Delete(RutaFichTemp)
                                        Dim fcs As New FicherosColegioSolicitados With {
                    .FechaSolicitud = Utilidades.AhoraSqlServer(bd),
                    .idColegiado = idColegiado,
                    .idFicheroColegio = FicherosColegio.idFicheroColegio
                }
                                        bd.FicherosColegioSolicitados.AddObject(fcs)
                                        bd.SaveChanges()
                                        Recepcion.Recibir(Nothing, False)
                                        DevExpress.Xpf.Core.DXMessageBox.Show("El documento podrá ser visualizado cuando haya sido descargado. " &
                                                           "Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")

                                    End If
                                Else
                                    ' Other PKICOAS errors are rethrown to the outer handler,
                                    ' which shows the message.
                                    Throw New TSException(exTS.Message, exTS, Nothing, Nothing)
                                End If

                                ' Reached only after the certificate case. The rethrow above and
                                ' exceptions of any other type skip this line and go straight to
                                ' the outer handler.
                                ArrancarAdobe = False

                            End Try
                        Else
                            ' no está el pdf ni el fir en el directorio de datos
                            ' compruebo si tengo en descarga el fichero
                            Dim fcs = From c In bd.FicherosColegioSolicitados Where c.idFicheroColegio = idFicheroColegio And c.FechaDescarga Is Nothing And c.FechaCancelacion Is Nothing And c.idColegiado = idColegiado
                            ' A pending request is one for this colegiado with neither
                            ' FechaDescarga nor FechaCancelacion set. If one exists, no duplicate
                            ' is inserted and Recepcion.Recibir is called again instead.
                            If fcs.Count > 0 Then
                                Recepcion.Recibir(Nothing, False)
                                DevExpress.Xpf.Core.DXMessageBox.Show("El documento podrá ser visualizado cuando haya finalizado su descarga. " &
                                                   "Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                                ArrancarAdobe = False
                            Else
                                ' sino pregunto si quiere que se lo descargue
                                Dim ans As Integer
                                ' The MessageBoxResult is held as an Integer. Only Yes creates a
                                ' request.
                                ans = DevExpress.Xpf.Core.DXMessageBox.Show("El documento no está descargado. ¿Desea Descargarlo?", "Atención", MessageBoxButton.YesNo)
                                If ans = MessageBoxResult.Yes Then
                                    Dim fcs2 As New FicherosColegioSolicitados With {
                    .FechaSolicitud = Utilidades.AhoraSqlServer(bd),
                    .idColegiado = idColegiado,
                    .idFicheroColegio = FicherosColegio.idFicheroColegio
                }
                                    bd.FicherosColegioSolicitados.AddObject(fcs2)
                                    bd.SaveChanges()
                                    Recepcion.Recibir(Nothing, False)
                                    DevExpress.Xpf.Core.DXMessageBox.Show("El documento podrá ser visualizado cuando haya sido descargado. " &
                                                       "Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                                End If
                                ' Cleared whatever the answer, because the file is not on disk
                                ' yet.
                                ArrancarAdobe = False
                            End If

                        End If
                    End If
                End If

                If ArrancarAdobe Then
                    ' GuardarComo copies the file to a path the user chooses instead of opening
                    ' it. The PDF is preferred, and the .zip is used only when nothing exists at
                    ' RutaFichPDF.
                    If GuardarComo Then
                        Dim sfd As New Microsoft.Win32.SaveFileDialog
                        sfd.FileName = FicherosColegio.NombreFichero
                        If File.Exists(RutaFichPDF) Then
                            sfd.Filter = "Fichero PDF|*.pdf"
                            sfd.DefaultExt = ".pdf"
                            ' ShowDialog returns a nullable Boolean. Cancelling gives False and no
                            ' copy is made. An existing target file is overwritten.
                            If sfd.ShowDialog Then
                                File.Copy(RutaFichPDF, sfd.FileName, True)
                            End If
                        Else
                            sfd.Filter = "Fichero ZIP|*.zip"
                            sfd.DefaultExt = ".zip"
                            If sfd.ShowDialog Then
                                File.Copy(RutaFichZip, sfd.FileName, True)
                            End If
                        End If
                    Else
                        If File.Exists(RutaFichPDF) Then
                            ' Process.Start on a file path hands the file to the program
                            ' associated with its extension.
                            Process.Start(RutaFichPDF)
                        Else
                            Process.Start(RutaFichZip)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

            ' Errors whose code matches PROCESO_CANCELADO.* are dropped without any message.
            If Not ex.Es("PROCESO_CANCELADO.*") Then
                ' Corrupt copies are logged and the bad local copy is removed: the .fir for an
                ' invalid signed file, or the .fvce path for a hash mismatch. A new download
                ' request is then added so a later reception can replace the file.
                If ex.Es("ERROR.NO_COINCIDE_HASH") Or ex.Es("ERROR.FICHERO_FIRMADO_INCORRECTO") Then
                    ErrorNoControlado("AbreFicheroColegio", ex)
                    If ex.Es("ERROR.FICHERO_FIRMADO_INCORRECTO") Then
                        File.Delete(RutaFichFirmado)
                    Else
                        File.Delete(RutaFichTemp)
                    End If
                    Dim fcs2 As New FicherosColegioSolicitados With {
                    .FechaSolicitud = Utilidades.AhoraSqlServer(bd),
                    .idColegiado = idColegiado,
                    .idFicheroColegio = FicherosColegio.idFicheroColegio
                }
                    bd.FicherosColegioSolicitados.AddObject(fcs2)
                    bd.SaveChanges()
                    DevExpress.Xpf.Core.DXMessageBox.Show("El fichero recibido está corrupto. Se volverá a descargar. " &
                                     "Podrá ser visualizado cuando haya sido descargado, si vuelve a recibir este mensaje, " &
                                     "póngase en contacto con el Dep. de Informática del SOLDEREL. " &
                                     "Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                Else
                    ' Certificate-not-found errors that reach this point are shown to the user but
                    ' not logged as unhandled.
                    If Not ex.Es("CERTIFICADO_NO_ENCONTRADO") Then
                        ErrorNoControlado("AbreFicheroColegio", ex)
                    End If
                    DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
                End If
            End If

        Finally
            ' Runs on every path, including the early exit for non-positive ids.
            If bd IsNot Nothing Then bd.Dispose()
        End Try

    End Sub

    ''' <summary>Abre la factura si existe, en el - directorio de datos.  Si no existe busca en el directorio de datos el fichero firmado y desencripta la factura y la abre.
    ''' Si el fichero firmado no existe en el directorio de datos y el fichero aún no está descargado gestiona al solicitud de descarga, cosa que no debería suceder nunca.</summary>
    Friend Shared Sub AbreFactura(bd As COASVDEntities, ByVal idFicheroColegio As Integer, Optional ByVal GuardarComo As Boolean = False)

        Dim FicherosColegio As FicherosColegio
        Dim RutaFichFirmado As String
        Dim RutaFichPDF As String
        Dim Arrancaradobe As Boolean
        Dim sfd As Microsoft.Win32.SaveFileDialog

        ' The context is owned by the caller and is not disposed here. Invoices live in the
        ' FACTURAS folder, and .fraf marks the signed copy.
        Try

            ' First throws when no record matches, and the handler below then shows that error's
            ' message.
            FicherosColegio = (From c In bd.FicherosColegio Where c.idFicheroColegio = idFicheroColegio).First
            RutaFichFirmado = cap.RutaDatos & "FACTURAS\" & FicherosColegio.NombreFichero & ".fraf"
            RutaFichPDF = cap.RutaDatos & "FACTURAS\" & FicherosColegio.NombreFichero & ".pdf"
            Arrancaradobe = True


            'Si la factura no existe la desencriptamos y la abrimos
            If Not File.Exists(cap.RutaDatos & "FACTURAS\" & FicherosColegio.NombreFichero & ".pdf") Then

                RutaFichPDF = cap.RutaDatos & "FACTURAS\" & FicherosColegio.NombreFichero & ".pdf"
                If File.Exists(RutaFichFirmado) Then
                    ' Writes the PDF to RutaFichPDF from the signed file without validating
                    ' signatures. Arrancaradobe stays True, so the new PDF is opened or saved
                    ' straight away.
                    PKI_SOLDEREL.LeerFichFirmadoSinValidarFirmas(RutaFichFirmado, RutaFichPDF, Nothing, Nothing, True, True)
                Else
                    ' compruebo si tengo en descarga el fichero
                    Dim fcs = From c In bd.FicherosColegioSolicitados Where c.idFicheroColegio = idFicheroColegio And c.idColegiado = idColegiado And c.FechaDescarga Is Nothing And c.FechaCancelacion Is Nothing
                    ' Same pending-request rule as for documents: not downloaded, not cancelled,
                    ' and for this colegiado.
                    If fcs.Count > 0 Then
                        Recepcion.Recibir(Nothing, False)
                        DevExpress.Xpf.Core.DXMessageBox.Show("El documento podrá ser visualizado cuando haya finalizado su descarga. " &
                                           "Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                        Arrancaradobe = False
                    Else
                        ' sino pregunto si quiere que se lo descargue
                        Dim ans As Integer
                        ans = DevExpress.Xpf.Core.DXMessageBox.Show("El documento no está descargado. ¿Desea Descargarlo?", "Atención", MessageBoxButton.YesNo)
                        If ans = MessageBoxResult.Yes Then
                            Dim fcs2 As New FicherosColegioSolicitados With {
                        .FechaSolicitud = Utilidades.AhoraSqlServer(bd),
                        .idColegiado = idColegiado,
                        .idFicheroColegio = FicherosColegio.idFicheroColegio
                    }
                            bd.FicherosColegioSolicitados.AddObject(fcs2)
                            bd.SaveChanges()
                            Recepcion.Recibir(Nothing, False)
                            DevExpress.Xpf.Core.DXMessageBox.Show("El documento podrá ser visualizado cuando haya sido descargado. " &
                                               "Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                        End If
                        ' Nothing can be shown until the download completes, whatever the answer.
                        Arrancaradobe = False
                    End If
                End If
            End If
            If Arrancaradobe Then
                ' Save As offers only a PDF filter, and the copy overwrites the chosen file.
                If GuardarComo Then
                    sfd = New Microsoft.Win32.SaveFileDialog
                    sfd.FileName = FicherosColegio.NombreFichero
                    sfd.Filter = "Fichero PDF|*.pdf"
                    sfd.DefaultExt = ".pdf"
                    If sfd.ShowDialog Then
                        File.Copy(RutaFichPDF, sfd.FileName, True)
                    End If

                Else
                    Process.Start(RutaFichPDF)
                End If

            End If

        Catch ex As Exception

            If Not ex.Es("PROCESO_CANCELADO.*") Then
                ' Only a hash mismatch triggers cleanup: the .fraf is deleted and requested again.
                ' Unlike in AbreFicheroColegio, no error is logged here, and other errors only
                ' show their message.
                If ex.Es("ERROR.NO_COINCIDE_HASH") Then
                    File.Delete(RutaFichFirmado)
                    Dim fcs2 As New FicherosColegioSolicitados With {
                    .FechaSolicitud = Utilidades.AhoraSqlServer(bd),
                    .idColegiado = idColegiado,
                    .idFicheroColegio = FicherosColegio.idFicheroColegio
                }
                    bd.FicherosColegioSolicitados.AddObject(fcs2)
                    bd.SaveChanges()
                    DevExpress.Xpf.Core.DXMessageBox.Show("El fichero recibido está corrupto. Se volverá a descargar. " &
                                     "Podrá ser visualizado cuando haya sido descargado, si vuelve a recibir este mensaje, " &
                                     "póngase en contacto con el Dep. de Informática del SOLDEREL. " &
                                     "Puede ver el progreso de las descargas en el apartado 'Recepción de Documentos'", "Atención")
                Else
                    DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
                End If
            End If

        End Try

    End Sub

End Class
