' Stand-in for the maker's utility library tsl5: its connection and session data types (tsl5.Datos, tsl5.Enumeraciones).
Namespace tsl5.Enumeraciones

    ''' <summary>Kind of database a BBDD describes: a SQL Server instance or an attached .mdf file.</summary>
    Public Enum TipoBD
        SQLServer
        MDF
    End Enum

End Namespace

Namespace tsl5.Datos

    ''' <summary>
    ''' Connection data of one database. Public fields, so System.Text.Json reads them when
    ''' IncludeFields is set.
    ''' </summary>
    Public Class BBDD
        Public DataBase As String
        Public Password As String
        Public Usuario As String
        Public Tipo As tsl5.Enumeraciones.TipoBD
        Public Servidor As String
        Public Puerto As Integer
        Public Fichero As String
    End Class

    ''' <summary>The databases the client works with; the first one is the main database.</summary>
    Public Class DatosConexionCliente
        Public BasesDatos As New List(Of BBDD)
    End Class

    ''' <summary>Client configuration handed to the user controls.</summary>
    Public Class DatosConfiguracionCliente
    End Class

    ''' <summary>Client session handed to the user controls.</summary>
    Public Class DatosSesionCliente
    End Class

End Namespace
