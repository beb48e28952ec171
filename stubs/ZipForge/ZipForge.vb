' Stand-in for the zip library ZipForge.NET (ComponentAce): opening a zip and extracting its files, over System.IO.Compression.
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions

Namespace ComponentAce.Compression.Archiver

    ''' <summary>The archive operation a progress report belongs to.</summary>
    Public Enum ProcessOperation
        Add
    End Enum

    ''' <summary>Where in its operation a progress report is.</summary>
    Public Enum ProgressPhase
        Start
        Process
        [End]
    End Enum

End Namespace

Namespace ComponentAce.Compression.ZipForge

    ''' <summary>A zip archive on disk, opened from FileName, whose files extract into BaseDir.</summary>
    Public Class ZipForge
        Implements IDisposable

        Private Archivo As ZipArchive

        Public Property FileName As String
        Public Property BaseDir As String

        Public Sub OpenArchive()
            Archivo = ZipFile.OpenRead(FileName)
        End Sub

        ''' <summary>Extracts into BaseDir, with their stored paths and replacing existing files, the files whose path in the archive matches the mask (* and ? wildcards, any case).</summary>
        Public Sub ExtractFiles(FileMask As String)
            Dim Patron As New Regex("^" & Regex.Escape(FileMask).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase)
            For Each Entrada In Archivo.Entries.Where(Function(x) x.Name <> "" AndAlso Patron.IsMatch(x.FullName))
                Dim Destino As String = Path.Combine(BaseDir, Entrada.FullName)
                Directory.CreateDirectory(Path.GetDirectoryName(Destino))
                Entrada.ExtractToFile(Destino, True)
            Next
        End Sub

        Public Sub CloseArchive()
            Archivo.Dispose()
            Archivo = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Archivo IsNot Nothing Then CloseArchive()
        End Sub

    End Class

End Namespace
