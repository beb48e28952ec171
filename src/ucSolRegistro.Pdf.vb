Imports System.IO
Imports bdCOASVD
Imports tsl5.Extensiones
Imports DevExpress.Xpf.Core

Partial Public Class ucSolRegistro
  Public Async Sub GeneraSolRegistro(PreguntarVisualizacion As Boolean)
    ' Stops when the save did not happen.
    If apCL.Guardar(Nothing, Nothing, True, False) Then
      Exit Sub
    End If

    Dim sr As Documentos = apCL.DataContext
    Dim ruta As String = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & sr.idDocumento.ToString & ".pdf"
    Try
      'Elimina el archivo si existe
      If File.Exists(ruta) Then
        File.Delete(ruta)
      End If
    Catch ex As Exception
      ' The file is probably open in another program; nothing is generated.
      DXMessageBox.Show("No se ha podido eliminar la solicitud de registro anterior, probablemente porque está abierta. Ciérrela y vuélvalo a intentar.", "Atención")
      Exit Sub
    End Try

    'Si ya tiene NRL y ficheros, se usa el nombre del último fichero
    If NothingAVacio(sr.NRL) <> "" AndAlso
       sr.FicherosColegiados.Count > 0 Then
      ' With an NRL and at least one file, the PDF is named after the last file, for example
      ' NRL_007.pdf. A failed delete stops here as the one above does.
      Dim NombreFich As String = sr.NRL & "_" & sr.FicherosColegiados.OrderBy(Function(x) x.NumeroFichero).Last.NumeroFichero.ToString.PadLeft(3, "0"c)
      ruta = Comun.cap.RutaDatos & "DOCUMENTOS_COLEGIADOS\" & NombreFich & ".pdf"
      Try
        'Elimina el archivo si existe
        If File.Exists(ruta) Then
          File.Delete(ruta)
        End If
      Catch ex As Exception
        DXMessageBox.Show("No se ha podido eliminar la solicitud de registro anterior, probablemente porque está abierta. Ciérrela y vuélvalo a intentar.", "Atención")
        Exit Sub
      End Try
    End If

    Comun.CreaSolRegistro(sr, ruta, bdCOASVD.Utilidades.AhoraSqlServer(bd))
    'Pregunta si quiere visualizar el PDF si PreguntarVisualizacion=True
    If (PreguntarVisualizacion AndAlso (DXMessageBox.Show("¿Desea Visualizar el archivo generado?", "Atención", System.Windows.MessageBoxButton.YesNo) = System.Windows.MessageBoxResult.Yes)) Then
      Process.Start(ruta)
    End If

  End Sub

End Class
