Imports bdCOASVD
Imports PKICOAS
Imports Xunit

''' <summary>Envios.CompruebaListoEnvio: whether a signed document of a work may be sent to the college.</summary>
Public Class EnviosTests
    Implements IClassFixture(Of Colegio)

    Private ReadOnly Colegio As Colegio

    Public Sub New(Colegio As Colegio)
        Me.Colegio = Colegio
    End Sub

    ''' <summary>A work of visado with its commission (COMUN.ENCARGO PROF.) and a project, each with the member as architect.</summary>
    Private Function Trabajo(bd As COASVDEntities, PorcentajeEncargo As Double, Optional Encargo As Boolean = True) As Documentos
        Dim t As New Trabajos With {.DescripcionTrabajo = "Vivienda", .idTipoActuacion = 1}
        If Encargo Then
            Dim e As New Documentos With {.Trabajos = t, .idTipoDocumento = 1, .idEstado = 6, .NRL = "2026-000001.001"}
            e.ArqInter.Add(New ArqInter With {.idColegiado = 1, .PorcentajePROYECTO = PorcentajeEncargo})
            bd.Documentos.AddObject(e)
        End If
        Dim p As New Documentos With {.Trabajos = t, .idTipoDocumento = 2, .idEstado = 4}
        p.ArqInter.Add(New ArqInter With {.idColegiado = 1})
        bd.Documentos.AddObject(p)
        bd.SaveChanges()
        Return p
    End Function

    ' A document is sent only after its work's commission has been filled in and sent.
    <Fact>
    Public Sub CompruebaListoEnvioExigeLaComunicacionEnviada()
        Dim bd = Colegio.Conexion()
        Dim ex = Assert.Throws(Of TSException)(Sub() Envios.CompruebaListoEnvio(bd, Trabajo(bd, 100, False)))
        Assert.StartsWith("Antes de enviar este documento debe rellenar y enviar", ex.Message)
        ex = Assert.Throws(Of TSException)(Sub() Envios.CompruebaListoEnvio(bd, Trabajo(bd, 100)))
        Assert.StartsWith("Antes de enviar este documento debe enviar", ex.Message)
    End Sub

    ' An architect without percentages takes those of the work's sent commission; with none there either, the document can't be sent.
    <Fact>
    Public Sub CompruebaListoEnvioTomaLosPorcentajesDeLaComunicacion()
        For Each Porcentaje In {100, 0}
            Dim bd = Colegio.Conexion()
            Dim p = Trabajo(bd, Porcentaje)
            p.Trabajos.Documentos.First(Function(d) d.idTipoDocumento = 1).FicherosColegiados.Add(New FicherosColegiados With {.NumeroFichero = 1, .FechaEnvio = Date.Now})
            If Porcentaje = 100 Then
                Envios.CompruebaListoEnvio(bd, p)
                Assert.Equal(100, p.ArqInter.Single.PorcentajePROYECTO)
            Else
                Assert.True(TSException.Es(Assert.Throws(Of TSException)(Sub() Envios.CompruebaListoEnvio(bd, p)), "PORCENTAJES_A_0"))
            End If
        Next
    End Sub

End Class
