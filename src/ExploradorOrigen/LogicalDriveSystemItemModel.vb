' Treats a drive as a folder whose name and path are driveName.
Namespace ExploradorOrigen
Public Class LogicalDriveSystemItemModel
    Inherits FolderSystemItemModel

    Public Sub New(ByVal driveName As String)
        MyBase.New(driveName, "Unidad", 0, driveName, Now)
    End Sub
End Class
End Namespace
