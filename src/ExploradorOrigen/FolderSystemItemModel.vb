' Builds the children of a folder node on demand: SelectChildren makes a new list on each call and
' fills it with subfolders first, then PDF files, so folders come before files. Each subfolder
' becomes another FolderSystemItemModel, so asking it for its children repeats the listing one
' level down. Errors go to debug output and are swallowed, leaving a partial or empty list.
Imports System.IO

Namespace ExploradorOrigen
Public Class FolderSystemItemModel
    Inherits FileSystemItemModelBase

    Public Sub New(ByVal name As String, ByVal type As String, ByVal size As Long, ByVal fullName As String, ByVal ModificationTime As DateTime)
        MyBase.New(name, type, size, fullName, ModificationTime)
    End Sub

    Public Overrides Function SelectChildren(ByVal item As Object) As System.Collections.IEnumerable
        Dim result As New List(Of FileSystemItemModelBase)()
        Me.InitFolders(result)
        Me.InitFiles(result)
        Return result
    End Function

    Private Sub InitFolders(ByVal items As List(Of FileSystemItemModelBase))
        Try
            Dim ready As Boolean = True
            Dim route As String = Me.FullName
            ' Turns a bare drive name such as "C:" into "C:\" so the drive root is listed, not the
            ' current directory on that drive.
            If (route.EndsWith(":")) Then
                route = route & "\"
            End If
            If (Me.FullName.EndsWith(":\")) Then
                ' Readiness is checked only for names ending in ":\"; a drive not found by
                ' GetDrives makes First throw, which the outer Catch turns into no folders.
                ready = DriveInfo.GetDrives().Where(Function(x) (x.Name = route)).First().IsReady
            End If
            If (ready) Then
                Dim dirs = Directory.GetDirectories(route)
                For Each folder In dirs
                    Try
                        ' Folders carry size 0; a failure here skips just that folder.
                        items.Add(New FolderSystemItemModel(Me.GetDirectoryName(folder), "Carpeta", 0, folder, New DirectoryInfo(folder).LastWriteTime))
                    Catch ex As Exception
                        Debug.WriteLine(ex.Message)
                    End Try
                Next
            End If
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Sub
    Private Sub InitFiles(ByVal items As List(Of FileSystemItemModelBase))
        Try
            ' Only PDF files are listed, from the drive's root for a bare drive name as in
            ' InitFolders; if the folder can't be read no files are added.
            Dim files = Directory.GetFiles(If(Me.FullName.EndsWith(":"), Me.FullName & "\", Me.FullName), "*.pdf")
            For Each filePath In files
                ' Caught per file so one unreadable file does not drop the others.
                Try
                    Dim info As New FileInfo(filePath)
                    items.Add(New FileSystemItemModel(Me.GetFileName(filePath), "Fichero", info.Length, filePath, info.LastWriteTime))
                Catch ex As Exception
                    Debug.WriteLine(ex.Message)
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the last path segment, e.g. "C:\Docs\Informes" gives "Informes".
    ''' </summary>
    Protected Function GetDirectoryName(ByVal path As String) As String
        Dim dirInfo As New DirectoryInfo(path)
        Return dirInfo.Name
    End Function
    Protected Function GetFileName(ByVal path As String) As String
        Dim info As New FileInfo(path)
        Return info.Name
    End Function

End Class
End Namespace
