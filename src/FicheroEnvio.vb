' Holds the state of one file being sent and reports changes to some of its properties through
' INotifyPropertyChanged, so a bound view can refresh. Estado, Progreso, DescripcionError and
' Limpiado raise PropertyChanged with their own names on every set, even when the new value equals
' the old one. The other properties are plain auto-properties that raise nothing.
Imports bdCOASVD.Estados
Imports System.ComponentModel
Imports System.Threading

Public Class FicheroEnvio
    Implements INotifyPropertyChanged

    Private _Estado As EstadoEnvio
    Private _Progreso as Integer
    Private _DescripcionError As String

    Private _Limpiado As Boolean

    Public Property idFichero As Integer
    Public Property NRL As String
    Public Property NombreFicheroBaseEnvio As String


    Public Property Direccion As String
    Public Property Municipio As String

    Public Property Limpiado As Boolean
        Get
            Return _Limpiado
        End Get
        Set(value As Boolean)
            _Limpiado = value
            ' The string passed must match the property name exactly, or bindings to Limpiado will
            ' not refresh. RaiseEvent with no handlers attached does nothing.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Limpiado"))
        End Set
    End Property

    Public Property Estado As EstadoEnvio
        Get
            Return _Estado
        End Get
        Set(value As EstadoEnvio)
            _Estado = value
            RaiseEvent PropertyChanged(Me, new PropertyChangedEventArgs("Estado"))
        End Set
    End Property

    ''' <summary>
    ''' Derived from the Estado enum name with underscores turned into spaces, so a member named A_B
    ''' reads "A B". Setting Estado raises a notification only under the name Estado, never under
    ''' DescripcionEstado.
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
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Progreso"))
        End Set
    End Property

    Public Property DescripcionError As String
        Get
            Return _DescripcionError
        End Get
        Set(value As String)
            _DescripcionError = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DescripcionError"))
        End Set
    End Property

    Public Property DescripcionTrabajo As String
    Public Property ClaseTrabajo As String
    Public Property TipoDocumento As String
    Public Property CodigoTipoDocumento As String
    Public Property Poblacion As String
    ''' <summary>
    ''' The initializer runs once per instance, so each FicheroEnvio starts with its own
    ''' CancellationTokenSource.
    ''' </summary>
    Public Property Cancelar As New CancellationTokenSource
    Public Property NumerosErrores As Integer
    Public Property Hash As String
    Public Property Reiniciar As Boolean
    Public Property Pausado As Boolean
    Public Property FicheroAEnviar As String

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
