' Stand-in for the maker's utility library tsl5: its WPF value converters (namespace tsl5.Convertidores), declared as resources in ucDocumento.xaml.
Namespace tsl5.Convertidores

    ' ucDocumento.xaml declares these as resources but binds none of them, so nothing converts through them:
    ' they only need to exist, with the Inverse that the XAML sets.

    Public Class BooleanVisibilityConverter
        Public Property Inverse As Boolean
    End Class

    Public Class NullToBooleanConverter
    End Class

    Public Class BooleanInverse
    End Class

    Public Class NulloABooleano
    End Class

    Public Class PorcentajeAPorcentajeRestadoToEditValue
    End Class

    Public Class CualExisteConverter
    End Class

    Public Class ValorCombinadoConverter
    End Class

    Public Class NumeroCiudadNombre
    End Class

    Public Class DominioActualizarDocumento
    End Class

    Public Class DominioObservacionesTrabajo
    End Class

    Public Class DominioPlazoVisadoSOLDEREL
    End Class

End Namespace
