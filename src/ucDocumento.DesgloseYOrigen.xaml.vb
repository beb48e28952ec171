' Holds serializable data for a document breakdown, made of nodes linked by id and idPadre that
' carry file details, and builds a file-system source for a DevExpress tree list. FileSystem fills
' its root list either with every logical drive or with a single drive or folder path. When the
' grid asks for the children of a node, FileSystem raises HijoSeleccionado and then hands the
' request to that item's own SelectChildren. Item models share a name, type, size, full path and
' time, and FileSystemItemModel is a leaf with no children.
Imports System.ComponentModel
Imports System.IO
Imports DevExpress.Xpf.Grid


Partial Public Class ucDocumento
    Inherits System.Windows.Controls.UserControl
    Implements tsWPF.IApCabLin

End Class


    <Serializable()>
    Public Class DesgloseDocumento
        Public Property Elementos As List(Of Nodo) = New List(Of Nodo)

        Public Function clone() As DesgloseDocumento
            ' MemberwiseClone makes a shallow copy, so the clone and the original share one
            ' Elementos list, and adding or removing nodes through either one changes both.
            Return CType(Me.MemberwiseClone(), DesgloseDocumento)
        End Function
    End Class


    <Serializable()>
    Public Class Nodo
        Implements INotifyPropertyChanged


        Public Property id As Integer
        ''' <summary>
        ''' This is nullable, so a node can carry no parent id at all, whereas id is always an
        ''' integer.
        ''' </summary>
        Public Property idPadre As Integer?
        Public Property Apartado As String
        Public Property ApartadoPadre As String
        Public Property DescripcionPadre As String
        Public Property Descripcion As String


        Public Property Obligatorio As String


        Public Property TextoAyuda As String


        ''' <summary>FICHERO</summary>
        Public Property RutaFichero As String


        Public Property NombreFichero As String


        Public Property Tamaño As Long


        Public Property Fecha As Date?


        Private _ContieneHijos As Boolean
        Public Property ContieneHijos As Boolean
            Get
                Return Me._ContieneHijos
            End Get
            Set(value As Boolean)
                ' PropertyChanged is raised only when the value really changes, so assigning the
                ' same value again does not make bound views refresh.
                If value <> Me._ContieneHijos Then
                    Me._ContieneHijos = value

                    ' ContieneHijos is the only Nodo property that notifies. Changes to the
                    ' auto-properties are not seen by bindings until something re-reads them.
                    Me.NotifyPropertyChanged("ContieneHijos")
                End If
            End Set
        End Property
        Public Property NoEsSellable As Boolean

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Sub NotifyPropertyChanged(ByVal info As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
        End Sub

    End Class

#Region "Explorador Origen"

Namespace ExploradorOrigen
    Public Class FileSystem
        Implements IChildNodesSelector

        ''' <summary>
        ''' Set to True by the parameterless constructor, which lists all drives, and to False by
        ''' the constructor that takes a path.
        ''' </summary>
        Public SistemaEntero As Boolean

#Region "Private Members"
        Public Event HijoSeleccionado(item As Object)
#End Region


#Region "Constructor"
        ''' <summary>
        ''' Create a source for the FileSystemTreeList
        ''' </summary>
        Public Sub New()
            SistemaEntero = True
            Me.Source = New List(Of FileSystemItemModelBase)()
            InitializeSource(Me.Source)
        End Sub

        ''' <summary>
        ''' Create a source for the TreeList but only with the directory we indicate
        ''' </summary>
        Public Sub New(ByVal Directorio As String)
            Try
                SistemaEntero = False
                Me.Source = New List(Of FileSystemItemModelBase)()
                'Solo la carpeta que nos han pasado


                If Directorio.EndsWith(":") Or Directorio.EndsWith(":\") Then
                    ' A path ending in ":" or ":\" is treated as a drive root, and its trailing
                    ' backslash is trimmed, so "C:\" is stored as "C:".
                    Source.Add(New LogicalDriveSystemItemModel(Directorio.TrimEnd("\"c)))
                Else
                    Dim di As DirectoryInfo = New DirectoryInfo(Directorio)

                    ' The folder gets its name from DirectoryInfo.Name, the type "Carpeta" and
                    ' size 0. Its creation time is passed in as the modification time.
                    Source.Add(New FolderSystemItemModel(di.Name, "Carpeta", 0, Directorio, di.CreationTime))
                End If

            Catch ex As Exception
                ' Any failure is rethrown with the same message and the original exception as its
                ' inner exception. A Nothing path fails at EndsWith and ends up here.
                Throw New Exception(ex.Message, ex)
            End Try
        End Sub
#End Region


#Region "Properties"
        Public Property Source As List(Of FileSystemItemModelBase)
            Get
                Return m_Source
            End Get
            Private Set(ByVal value As List(Of FileSystemItemModelBase))
                m_Source = value
            End Set
        End Property
#End Region
        Private m_Source As List(Of FileSystemItemModelBase)
        ''' <summary>
        ''' Called from the parameterless constructor after Source has been created. A subclass can
        ''' override it to fill the root list in another way.
        ''' </summary>
        Protected Overridable Sub InitializeSource(ByVal source As List(Of FileSystemItemModelBase))
            ' GetLogicalDrives returns strings such as "C:\", which are kept as they are. The
            ' single-path constructor trims the same input to "C:".
            For Each item As String In Directory.GetLogicalDrives()
                source.Add(New LogicalDriveSystemItemModel(item))
            Next
        End Sub

        ''' <summary>
        ''' Items that are not FileSystemItemModelBase get Nothing and raise no event. For the
        ''' others, HijoSeleccionado fires before the item builds its own children.
        ''' </summary>
        Public Function SelectChildren(ByVal item As Object) As IEnumerable Implements IChildNodesSelector.SelectChildren
            Dim m As FileSystemItemModelBase = TryCast(item, FileSystemItemModelBase)
            If m IsNot Nothing Then
                RaiseEvent HijoSeleccionado(item)
                Return m.SelectChildren(item)
            End If
            Return Nothing
        End Function
    End Class

    Public MustInherit Class FileSystemItemModelBase
        Implements IChildNodesSelector, INotifyPropertyChanged


        Public MustOverride Function SelectChildren(ByVal item As Object) As IEnumerable Implements IChildNodesSelector.SelectChildren

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private m_Name As String
        Private m_ItemType As String
        Private m_Resaltar As Boolean
        Private m_Size As Long = 0
        Private m_FullName As String
        Private m_ModificationTime As Date

        ''' <summary>
        ''' Values are set through the properties. Resaltar is left False, so building an item
        ''' raises no change event.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal type As String, ByVal size As Long, ByVal fullName As String, ByVal ModifiCationTime As Date)
            Me.Name = name
            Me.ItemType = type
            Me.Size = size
            Me.FullName = fullName
            Me.ModificationTime = ModifiCationTime
        End Sub
        Public Property Name As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property


        Public Property ItemType As String
            Get
                Return m_ItemType
            End Get
            Set(ByVal value As String)
                m_ItemType = value
            End Set
        End Property


        Public Property Resaltar As Boolean
            Get
                Return m_Resaltar
            End Get
            Set(ByVal value As Boolean)
                m_Resaltar = value
                ' Resaltar is the only item property that notifies, so a highlight set after
                ' binding shows at once, while changes to the name, size or path do not.
                NotifyPropertyChanged("Resaltar")
            End Set
        End Property


        Public Property Size As Long
            Get
                Return m_Size
            End Get
            Set(ByVal value As Long)
                m_Size = value
            End Set
        End Property


        Public Property FullName As String
            Get
                Return m_FullName
            End Get
            Set(ByVal value As String)
                m_FullName = value
            End Set
        End Property


        Public Property ModificationTime As Date
            Get
                Return m_ModificationTime
            End Get
            Set(ByVal value As Date)
                m_ModificationTime = value
            End Set
        End Property


        Private Sub NotifyPropertyChanged(ByVal info As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
        End Sub
    End Class

    Public Class FileSystemItemModel
        Inherits FileSystemItemModelBase

        Public Sub New(ByVal name As String, ByVal type As String, ByVal size As Long, ByVal fullName As String, ByVal ModificationTime As Date)
            MyBase.New(name, type, size, fullName, ModificationTime)
        End Sub
        Public Overrides Function SelectChildren(ByVal item As Object) As IEnumerable
            ' Returning Nothing makes a file a leaf, so a file node has no children to show.
            Return Nothing
        End Function
    End Class


End Namespace
#End Region
