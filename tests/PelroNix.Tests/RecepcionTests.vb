Imports Xunit

Public Class RecepcionTests

    ' ucRecepcion's label: each state of the reception its text, any other by its name.
    <Fact>
    Public Sub EstableceEtiquetaOperacionActualNombraElEstado()
        Assert.Equal("Estado de la Recepción: Recibiendo", Recepcion.EstableceEtiquetaOperacionActual(Recepcion.EstadoRecepcion.RECIBIENDO))
        Assert.Equal("Estado de la Recepción: CANCELADO", Recepcion.EstableceEtiquetaOperacionActual(Recepcion.EstadoRecepcion.CANCELADO))
    End Sub

End Class
