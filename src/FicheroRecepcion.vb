Imports System.Threading
Imports DevExpress.Mvvm
Imports DRALEVIA
Imports DevExpress.Xpf.Grid
Imports System

''' <summary>
''' One queued incoming file. Estado and Progreso keep their own backing fields and notify their
''' changes, and the readable label is built from Estado.
''' </summary>
Public Class FicheroRecepcion
    Inherits BindableBase

    Public Property idFichero As Integer
    Public Property idFicheroSolicitado As Integer
    Public Property NombreFichero As String
    Public Property NRL As String
    Public Property Direccion As String
    Public Property Municipio As String
    Public Property Estado As Recepcion.EstadoRecepcion
        Get
            Return _Estado
        End Get
        Set(value As Recepcion.EstadoRecepcion)
            _Estado = value
            RaisePropertyChanged("Estado")
            RaisePropertyChanged("DescripcionEstado")
        End Set
    End Property
    ''' <summary>
    ''' Derived from the enum member's name, so renaming a member changes the label shown. Every
    ''' underscore becomes a space: a member named A_B reads "A B".
    ''' </summary>
    Public ReadOnly Property DescripcionEstado As String
        Get
            Return _Estado.ToString.Replace("_", " ")
        End Get
    End Property
    Public Property Progreso As Integer
        Get
            Return _Progreso
        End Get
        Set(value As Integer)
            _Progreso = value
            RaisePropertyChanged("Progreso")
        End Set
    End Property
    Public Property DescripcionError As String
    Public Property DescripcionTrabajo As String
    Public Property ClaseTrabajo As String
    Public Property TipoDocumento As String
    Public Property TipoFichero As String
    Public Property Poblacion As String
    Public Property FicheroOrigen As String
    Public Property FicheroDestino As String
    Public Property EsFicheroDeColegiado As Boolean
    Public Property NumerosErrores As Integer
    Public Property Reiniciar As Boolean
    ''' <summary>
    ''' Each file carries its own source, so one file can be cancelled without touching the others.
    ''' It has one from the start, and each download replaces it with a new one.
    ''' </summary>
    Public Property Cancelar As New CancellationTokenSource
    Public Property Pausado As Boolean
    Public Property Limpiado As Boolean

    Private _Estado As Recepcion.EstadoRecepcion
    Private _Progreso As Integer
    Private Delegate Sub UpdateDelegate()
End Class
