' Stand-in for the maker's utility library tsl5: its folder helpers (namespace tsl5.Ficheros).
Imports System.IO

Namespace tsl5.Ficheros

    Public Module FuncionesFicheros

        ''' <summary>Deletes the folder's files and subfolders; the folder itself too unless SoloContenido.</summary>
        Public Sub EliminaDirectorio(Directorio As String, SoloContenido As Boolean)
            If Not SoloContenido Then
                Directory.Delete(Directorio, True)
                Return
            End If
            For Each f In Directory.GetFiles(Directorio)
                File.Delete(f)
            Next
            For Each d In Directory.GetDirectories(Directorio)
                Directory.Delete(d, True)
            Next
        End Sub

        ''' <summary>Copies the folder's files into Destino (created if missing), with its subfolders when Subdirectorios; existing files are replaced only when Sobrescribir.</summary>
        Public Sub CopiaDirectorio(Origen As String, Destino As String, Subdirectorios As Boolean, Sobrescribir As Boolean)
            Directory.CreateDirectory(Destino)
            For Each f In Directory.GetFiles(Origen)
                Dim FicheroDestino As String = Path.Combine(Destino, Path.GetFileName(f))
                If Sobrescribir OrElse Not File.Exists(FicheroDestino) Then File.Copy(f, FicheroDestino, True)
            Next
            If Subdirectorios Then
                For Each d In Directory.GetDirectories(Origen)
                    CopiaDirectorio(d, Path.Combine(Destino, Path.GetFileName(d)), True, Sobrescribir)
                Next
            End If
        End Sub

    End Module

End Namespace
