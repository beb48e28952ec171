' Stand-in for the PKI library PKIcoas: UtilsBArray and Progreso (byte arrays to and from files, and the base of progress reporters).
Imports System.IO

Namespace PKICOAS

    Public Class UtilsBArray

        ''' <summary>Writes Datos to Fichero (inside Carpeta when it is not empty); Añadir appends instead of replacing.</summary>
        Public Shared Sub Array2Fichero(Datos As Byte(), Carpeta As String, Fichero As String, Añadir As Boolean)
            Using fs As New FileStream(Path.Combine(If(Carpeta, ""), Fichero), If(Añadir, FileMode.Append, FileMode.Create))
                fs.Write(Datos, 0, Datos.Length)
            End Using
        End Sub

        ''' <summary>Reads at most MaxBytes of Fichero (inside Carpeta when it is not empty), from byte Desde on.</summary>
        Public Shared Function Fichero2Array(Fichero As String, Optional Carpeta As String = "",
                                             Optional MaxBytes As Long = Long.MaxValue, Optional Desde As Long = 0) As Byte()
            Using fs = File.OpenRead(Path.Combine(If(Carpeta, ""), Fichero))
                fs.Position = Math.Min(Desde, fs.Length)
                Return New BinaryReader(fs).ReadBytes(CInt(Math.Min(MaxBytes, fs.Length - fs.Position)))
            End Using
        End Function

    End Class

    ''' <summary>Receives the progress of long operations: the library sets Minimo and Maximo, then Valor.</summary>
    Public MustInherit Class Progreso
        Public Overridable Property Maximo As Double
        Public Overridable Property Minimo As Double
        Public Overridable Property Valor As Double
    End Class

End Namespace
