Imports System.IO
Imports Xunit

''' <summary>The member's data folder (ConfiguracionAP) and the source-file explorer of ucDocumento (ExploradorOrigen).</summary>
Public Class DatosLocalesTests

    Private Shared Function Carpeta() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
    End Function

    ' dxwInicio: the data path gets the folders where documents, certificates and what the college returns are kept.
    <Fact>
    Public Sub ConfigurarCreaLasCarpetasDeDatos()
        Dim ruta = Path.Combine(Carpeta(), "Datos") & Path.DirectorySeparatorChar
        Call New ConfiguracionAP With {.RutaDatos = ruta}.Configurar()
        For Each c In {"DOCUMENTOS_SOLDEREL", "DOCUMENTOS_COLEGIADOS", "FACTURAS", "AVISOS_COBRO", "NOTAS_VISADO", "CERTS"}
            Assert.True(Directory.Exists(ruta & c), c)
        Next
    End Sub

    ' ucDocumento's source tree: a folder's children are its folders first, then its PDF files only, and opening it tells the screen.
    <Fact>
    Public Sub FileSystemListaCarpetasYDespuesLosPDF()
        Dim raiz = Carpeta()
        Directory.CreateDirectory(Path.Combine(raiz, "Planos"))
        File.WriteAllText(Path.Combine(raiz, "Memoria.pdf"), "%PDF")
        File.WriteAllText(Path.Combine(raiz, "Notas.txt"), "")
        Dim fs As New ExploradorOrigen.FileSystem(raiz)
        Dim abierto As Object = Nothing
        AddHandler fs.HijoSeleccionado, Sub(item) abierto = item
        Dim hijos = fs.SelectChildren(fs.Source.Single).Cast(Of ExploradorOrigen.FileSystemItemModelBase).ToList
        Assert.Same(fs.Source.Single, abierto)
        Assert.Equal(New String() {"Planos", "Memoria.pdf"}, hijos.Select(Function(h) h.Name).ToArray)
        Assert.IsType(Of ExploradorOrigen.FileSystemItemModel)(hijos(1))
    End Sub

End Class
