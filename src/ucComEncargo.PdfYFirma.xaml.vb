' Code-behind for a WPF user control that edits a commission communication document (Documentos
' held in apCL.DataContext), generates its PDF and drives its signing. The intervention grid
' validates each row against its intervention type, and a file picker stores an attached scanned
' PDF on the document. GeneraComEncargo saves through apCL.Guardar, clears any earlier output file
' and writes the PDF. Firmar_Click also saves, checks the document state and resets the signatures
' of related documents whose author set differs. It then builds the PDF if it is still missing and
' hands off to CompruebaNTLyNRL and FirmarClick. The Firmando flag blocks re-entry while signing.
Imports TSpdf
Imports System.Data.EntityClient
Imports System.Data.Objects
Imports bdCOASVD
Imports tsWPF
Imports System.Linq
Imports PKICOAS
Imports PKICOAS.criptografia
Imports System.IO
Imports tsl5
Imports System.Diagnostics
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Controls
Imports bdLocalVD
Imports bdCOASVD.Utilidades
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports bdLocalVD.LocalVistasComVisDom

Partial Public Class ucComEncargo
    Inherits UserControl


    ''' <summary>
    ''' A row is rejected by setting IsValid to False and showing why. The society NIF is required
    ''' exactly when the intervention type code is "TI.TRYOTD" and is forbidden for every other
    ''' type.
    ''' </summary>
    Private Sub tvArqInter_ValidaFila(sender As Object, e As GridRowValidationEventArgs) Handles tvArqInter.ValidateRow
        Dim arq As ArqInter = e.Row

        If arq.idTipoIntervencion Is Nothing Then
            e.IsValid = False
            DXMessageBox.Show("El tipo de intervención es obligatorio", "Error")
            Exit Sub
        End If
        ' First throws if no Enumeraciones row has this id, and the exception leaves the handler.
        Dim TipoInterv = bd.Enumeraciones.First(Function(x) x.idEnumeracion = arq.idTipoIntervencion.Value)
        If TipoInterv.Codigo = "TI.TRYOTD" Then
            If arq.NIFSdadTmp.NothingAVacio = "" Then
                e.IsValid = False
                DXMessageBox.Show("Si interviene como Técnico Redactor o Técnico Director debe especificar la Sociedad Proyectista para la que trabaja", "Error")
                Exit Sub
            End If
        Else
            If arq.NIFSdadTmp.NothingAVacio <> "" Then
                e.IsValid = False
                DXMessageBox.Show("Rellene el campo de 'Sociedad Proyectista' sólo cuando se intervenga como 'Técnico Redactor o Director'", "Error")
                Exit Sub
            Else
                ' For non-"TI.TRYOTD" types with no society NIF, both society ids are cleared so
                ' an earlier link does not survive the type change.
                arq.idSdad = Nothing
                arq.idSociedad = Nothing
            End If
        End If
    End Sub

    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        'El documento cargado ya tiene todo lo necesario para poder dar el dato.
        Dim curDoc As Documentos = apCL.DataContext
        Return curDoc.Trabajos.DescripcionTrabajo
    End Function

    Private Sub ComEncargo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            ' Errors whose code matches "ERROR_COMUN.*", such as the open-file refusal thrown by
            ' GeneraComEncargo, are only shown. Any other error is also passed to
            ' ErrorNoControladoApCL.
            GeneraComEncargo(True)
        Catch ex As Exception
            If Not TSException.Es(ex, "ERROR_COMUN.*") Then ErrorNoControladoApCL(apCL, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' The output path is RutaDatos plus DOCUMENTOS_COLEGIADOS\ plus the document id, e.g. id 125
    ''' gives ...\125.pdf. When the document has an NRL and colegiado files, the name becomes
    ''' NRL_NNN instead.
    ''' </summary>
    Public Sub GeneraComEncargo(ByVal PreguntarVisualizacion As Boolean)
        ' Comentarios:  Hace un guardar (si procede) y genera el pdf de la comunicación de encargo.
        Dim curDoc As Documentos

        ' Generation only goes ahead when Guardar returns False. Otherwise the method does
        ' nothing.
        If apCL.Guardar(Nothing, Nothing, True, False) = False Then

            curDoc = apCL.DataContext
            Dim sFich As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & curDoc.idDocumento.ToString & ".pdf"

            ' Borra el temporal del TS
            Try
                ' The id-named file is deleted even if the NRL name is used later. If it is
                ' locked, the user is told and nothing is generated.
                If File.Exists(sFich) Then File.Delete(sFich)
            Catch eDel As Exception
                DXMessageBox.Show("No se ha podido eliminar la comunicación de encargo anterior, probablemente porque está abierta. Ciérrela y vuélvalo a intentar.", "Atención")
                Return
            End Try

            ' Si existe el nrl y hay ficheros colegiados, el archivo se nombra con el NRL y el número del último fichero
            If curDoc.NRL.NothingAVacio <> "" AndAlso curDoc.FicherosColegiados.Count > 0 Then
                ' The highest NumeroFichero is padded to three digits, e.g. NRL "AB1" with files 2
                ' and 7 gives "AB1_007". Numbers of four or more digits are not truncated.
                Dim NRLFich As String = curDoc.NRL & "_" & curDoc.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last.NumeroFichero.ToString.PadLeft(3, "0")
                sFich = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & NRLFich & ".pdf"
                ' Deletion is retried until it succeeds or the user answers No. The TSException
                ' raised on No sits outside the later Try, so it always reaches the caller.
                Do
                    ' Borra el temporal
                    Try
                        If File.Exists(sFich) Then File.Delete(sFich)
                    Catch eNRL As Exception
                        If DXMessageBox.Show("El archivo a generar está abierto. Para volver a generarlo debe cerrarlo. ¿Desea volver a intentarlo?", "Atencion", MessageBoxButton.YesNo) = Windows.MessageBoxResult.No Then
                            Throw New TSException("No se puede eliminar el archivo " & sFich, "ERROR_COMUN.ARCHIVO_ABIERTO", Nothing)
                        End If
                        Continue Do
                    End Try
                    Exit Do
                Loop
            End If

            Try
                ' The creation time comes from AhoraSqlServer(bd), not from the local clock.
                CreaComunicacionEncargo(curDoc, sFich, bdCOASVD.Utilidades.AhoraSqlServer(bd))
                If PreguntarVisualizacion Then
                    If DXMessageBox.Show("¿Desea Visualizar el archivo generado?", "Atención", MessageBoxButton.YesNo) = Windows.MessageBoxResult.Yes Then
                        Process.Start(sFich)
                    End If
                End If
                ' While signing (no question to view), a failure goes to Firmar_Click, which stops
                ' the signing and reports it.
            Catch ex As Exception When PreguntarVisualizacion
                ErrorNoControladoApCL(apCL, ex)
                DXMessageBox.Show(ex.Message, "Error")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The chosen path goes both into the editor and into curDoc.FicheroEscaneado. Firmar_Click
    ''' checks that value and passes it to FirmarClick.
    ''' </summary>
    Private Sub RutaDocumentoAdjunto_DefaultButtonClick(sender As Object, e As RoutedEventArgs) Handles RutaDocumentoAdjunto.DefaultButtonClick
        Try
            ' Sólo se puede poner el documento si la descripción es editable
            If teDescripcion.IsReadOnly = False Then
                Dim curDoc As Documentos = apCL.DataContext
                Dim FichDl As New Microsoft.Win32.OpenFileDialog()
                FichDl.CheckPathExists = True
                FichDl.Filter = "Documento pdf|*.pdf"
                If FichDl.ShowDialog Then
                    RutaDocumentoAdjunto.EditValue = FichDl.FileName
                    curDoc.FicheroEscaneado = FichDl.FileName
                End If
            Else
                DXMessageBox.Show("No se puede modificar la comunicación de encargo.", "Error")
            End If
        Catch ex As Exception
            ErrorNoControladoApCL(apCL, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Firmando stops a second click from starting another signing run. Finally resets it on every
    ''' exit, including the early Return after the scanned-file question.
    ''' </summary>
    Private Sub Firmar_Click(sender As Object, e As RoutedEventArgs)
        If Firmando = False Then
            Firmando = True
            Try
                Dim curDoc As Documentos = apCL.DataContext
                ' A document with no NRL but with an expedient number is refused before anything
                ' is saved.
                If curDoc.NRL.NothingAVacio = "" AndAlso curDoc.NumeroExpedienteDocumento.NothingAVacio <> "" Then
                    If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                    DXMessageBox.Show("No se pueden firmar documentos que se iniciaron en papel.", "Atención")
                Else
                    If apCL.Guardar(Nothing, Nothing, True, False) = False Then
                        If Not DXSplashScreen.IsActive Then
                            DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(startLocation:=WindowStartupLocation.CenterScreen)
                        End If
                        DXSplashScreen.SetState("Generando paquete a firmar ...")

                        ' The file-to-sign record is generated before the state check, so it also
                        ' runs for documents that are then refused.
                        GenerarRegistroFicheroAFirmar(curDoc, bd)
                        ' Signing continues only for document states 2, 3, 10 or 11.
                        If curDoc.idEstado = 2 OrElse curDoc.idEstado = 3 OrElse curDoc.idEstado = 10 OrElse curDoc.idEstado = 11 Then
                            If curDoc.FicheroEscaneado.NothingAVacio = "" Then
                                Dim bx As Boolean = True
                                ' The splash is closed before the question so the dialog is not
                                ' covered by it, and it is reopened afterwards.
                                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                                bx = DXMessageBox.Show("Para encargos posteriores al 30/09/2010 es obligatorio adjuntar la 'Comunicación de Encargo + la Solicitud de Visado' firmada manuscritamente por los promotores. ¿Desea continuar de todos modos?", "Atención", MessageBoxButton.YesNo) = Windows.MessageBoxResult.Yes
                                If Not bx Then Return

                            End If
                            If Not DXSplashScreen.IsActive Then
                                DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(startLocation:=WindowStartupLocation.CenterScreen)
                            End If
                            DXSplashScreen.SetState("Generando paquete a firmar ...")

                            ' No me vale con setear el estado del documento porque hacer esto lo hago en funcion de los genera visto bueno,
                            ' pudiendo alcanzar el documento un visado en el que se requiera un nº colegiado a la vez que se debe firmar por SECRETARIA.
                            Dim mDoc = CType(apCL.DataContext, Documentos)

                            ' The query collects the other typed documents of the same work in
                            ' states 2, 3, 4, 6, 10 or 11. The communication itself is excluded by
                            ' a lower-cased comparison of its type code.
                            Dim DocsFirm = (From x In mDoc.Trabajos.Documentos
                                Where x.idTipoDocumento IsNot Nothing _
                                AndAlso x.TiposDocumentos.Codigo.ToLower <> "comun.encargo prof." _
                                AndAlso (x.idEstado = 2 OrElse x.idEstado = 6 OrElse x.idEstado = 3 OrElse x.idEstado = 4 OrElse x.idEstado = 10 OrElse x.idEstado = 11)).ToList

                            If DocsFirm.Count > 0 Then
                                ' Creamos una cadena con el NIF de los ArqInter de la comunicacion de encargo. Si esa cadena no coincide con la de alguno de los documentos,
                                ' revertimos sus ficheros colegiados a creado y revocamos las firmas.
                                ' Esto se hace para no obligarles a borrar las revisiones existentes, caso de que se añada un coautor.
                                Dim sNifDocs As String = ""

                                ' The key is the sorted NIFs each followed by "|", e.g. NIFs B and
                                ' A give "A|B|". Row order does not matter, but any added or
                                ' removed author changes the key.
                                For Each Arq In (From x In mDoc.ArqInter Order By x.Colegiados.NIF)
                                    sNifDocs &= Arq.Colegiados.NIF & "|"
                                Next

                                For Each ubDocs In DocsFirm
                                    Dim sNifFichColeg As String = ""
                                    For Each Arq In (From x In ubDocs.ArqInter Order By x.Colegiados.NIF)
                                        sNifFichColeg &= Arq.Colegiados.NIF & "|"
                                    Next
                                    If sNifFichColeg <> sNifDocs Then
                                        ' For a document whose author key differs, files in state
                                        ' 62 or 50 go back to 47 with both hashes cleared and
                                        ' every signer marked as not signed. The document returns
                                        ' to state 2 and is saved right away.
                                        Dim ListadoFichEncargoProf = From x In ubDocs.FicherosColegiados Where x.idEstado = 62 OrElse x.idEstado = 50 Select x
                                        For Each ubFich In ListadoFichEncargoProf.ToList
                                            ubFich.idEstado = 47
                                            ubFich.HashFichBase1 = ""
                                            ubFich.HashFichBase2 = ""
                                            For Each ubFirm In ubFich.Firmantes
                                                ubFirm.HaFirmado = False
                                            Next
                                        Next


                                        ubDocs.idEstado = 2

                                        apCL.Guardar(Nothing, Nothing, True, False)
                                    End If
                                Next
                            End If

                            ' Miramos si hay que generar la comunicación de encargo para que el proceso CompruebaNTLyNRL pueda usarlo.
                            If Not File.Exists(Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & mDoc.idDocumento.ToString & ".pdf") And curDoc.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last.HashFichBase1 = "" Then
                                GeneraComEncargo(False)
                            End If

                            ' Both calls use the NIF of the row focused in gcFirmas, so the signer
                            ' is whoever is selected there. The scanned path is passed, which may
                            ' be empty.
                            CompruebaNTLyNRL(bd, curDoc, CType(gcFirmas.GetFocusedRow(), ArqInter).Colegiados.NIF)
                            FirmarClick(bd, apCL, curDoc, CType(gcFirmas.GetFocusedRow(), ArqInter).Colegiados.NIF, curDoc.FicheroEscaneado.NothingAVacio)
                        Else
                            DXMessageBox.Show("El estado del documento no permite que sea firmado", "Atención")
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The splash is closed before the error dialog. Errors whose code is not
                ' "ERROR_COMUN.*" are also passed to ErrorNoControladoApCL.
                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                If Not TSException.Es(ex, "ERROR_COMUN.*") Then ErrorNoControladoApCL(apCL, ex)
                DXMessageBox.Show(ex.Message, "Error Firmando")
            Finally
                Firmando = False
            End Try
        End If
    End Sub


End Class
