Imports Xunit

Public Class RecepcionTests

    ' ucRecepcion's label: each state of the reception its text, any other by its name.
    <Fact>
    Public Sub EstableceEtiquetaOperacionActualNombraElEstado()
        Assert.Equal("Estado de la Recepción: Recibiendo", Recepcion.EstableceEtiquetaOperacionActual(Recepcion.EstadoRecepcion.RECIBIENDO))
        Assert.Equal("Estado de la Recepción: CANCELADO", Recepcion.EstableceEtiquetaOperacionActual(Recepcion.EstadoRecepcion.CANCELADO))
    End Sub

    ' ucRecepcion's list: a file's state, its label and its progress are told to the screen as they change.
    <Fact>
    Public Sub FicheroRecepcionAvisaDeSuEstadoYSuProgreso()
        Dim f As New FicheroRecepcion, Avisos As New List(Of String)
        AddHandler f.PropertyChanged, Sub(s, e) Avisos.Add(e.PropertyName)
        f.Estado = Recepcion.EstadoRecepcion.RECIBIENDO
        f.Progreso = 50
        Assert.Equal({"Estado", "DescripcionEstado", "Progreso"}, Avisos)
    End Sub

End Class
