' Stand-in for the old local database's data model bdLocalVD (LocalVD.mdf, which the start imports once): its context, members and certificates, on the store of the ObjectContext stand-in: the .mdf file that it attaches holds the rows in that store's file form, and a missing file is an empty database.
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Data.SqlClient
Imports tsl5.Datos

Namespace bdLocalVD

    Public Class LocalVDEntities
        Inherits ObjectContext

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public ReadOnly Property Colegiados As ObjectSet(Of Colegiados) = CreateObjectSet(Of Colegiados)("Colegiados", "idColegiado")
        Public ReadOnly Property Certificados As ObjectSet(Of Certificados) = CreateObjectSet(Of Certificados)("Certificados", "CERT_ID")
    End Class

    Public Class Colegiados
        Inherits EntityObject
        Public Property idColegiado As Integer
        Public Property NIF As String
    End Class

    ''' <summary>A certificate kept in the local database, with its key container.</summary>
    Public Class Certificados
        Inherits EntityObject
        Public Property CERT_ID As String
        Public Property CERT_ID_Relacionado As String
        Public Property Nombre As String
        Public Property Apellidos As String
        Public Property CIF As String
        Public Property Codigo As String
        Public Property CodigoPersonal As String
        Public Property Tipo As String
        Public Property Titulo As String
        Public Property TipoContenido As String
        Public Property Observaciones As String
        Public Property CausaRevocacion As String
        Public Property FechaCreacion As Date?
        Public Property FechaValidez As Date?
        Public Property FechaCaducidad As Date?
        Public Property FechaPeticionRevocacion As Date?
        Public Property FechaRevocacion As Date?
        Public Property ContenedorClaves As Byte()
    End Class

    Public Class Utilidades

        ''' <summary>A new context on the local database that BaseDatos describes (its .mdf file attached).</summary>
        Public Shared Function NuevaConexion(BaseDatos As BBDD) As LocalVDEntities
            Dim cs As New SqlConnectionStringBuilder With {.DataSource = If(BaseDatos.Servidor, ""), .InitialCatalog = If(BaseDatos.DataBase, ""), .IntegratedSecurity = True}
            If Not String.IsNullOrEmpty(BaseDatos.Fichero) Then cs.AttachDBFilename = BaseDatos.Fichero
            Return New LocalVDEntities(cs.ConnectionString)
        End Function

    End Class

End Namespace
