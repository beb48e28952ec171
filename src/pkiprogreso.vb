' Progress reporter that stores its value in a FicheroEnvio as a percentage of Maximo, and reads
' it back from there.
Imports PKICOAS
Imports TSpdf
Imports itextsharp.text
Imports System.Text.Json
Imports TSpdfUtils
Imports bd = bdCOASVD.bdSOLDEREL
Imports System.Security.Cryptography.X509Certificates
Public Class pkiprogreso
    Inherits Progreso

    Private _fe As FicheroEnvio
    Public Sub New(fe As FicheroEnvio)
        _fe = fe
    End Sub

    Public Overrides Property Maximo As Double
    Public Overrides Property Minimo As Double

    Public Overrides Property Valor As Double
        Get
            Return _fe.Progreso
        End Get
        Set(value As Double)
            Debug.WriteLine("Progreso: " & value.ToString)
            ' For example, Maximo 200 and value 50 store 25; with Maximo 0 the Double division
            ' yields Infinity or NaN.
            _fe.Progreso = (value * 100) / Maximo
        End Set
    End Property

End Class
