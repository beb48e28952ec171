' Reports and logs unhandled exceptions, saves and restores grid column layouts, picks the files
' of a document to show to one member, and prepares the data folders. ErrorNoControlado builds one
' text from the exception chain and writes it to Errores.log. It then sends that text to an
' external WCF service, with a screenshot of VentanaInicio when one can be taken. If anything on
' that path fails, both exceptions go to ErroresFTP.log instead. Diseño keeps column layouts as
' serialized rows of ficherosconfiguracion, the same table whose rows DelegadoEliminarPlantilla
' deletes by id. Both open a new connection on dcn.BasesDatos(0).
Imports tsl5
Imports tsWPF
Imports System.ServiceModel

Partial Public Class Comun

  ''' <summary>
  ''' Installation number passed with each exception report; ErrorNoControlado reads it as it stands
  ''' at the time of the call.
  ''' </summary>
  Friend Shared NumeroInstalacion As String
  ''' <summary>
  ''' Window captured as the screenshot attached to exception reports.
  ''' </summary>
  Friend Shared VentanaInicio As dxwInicio

  ''' <summary>
  ''' These three wrappers report under the runtime type name of the screen's user control, so the
  ''' service receives the namespace-qualified class name.
  ''' </summary>
  Friend Shared Sub ErrorNoControladoApCL(ByVal Aplicacion As tsWPF.ApCabLin, ByVal ex As Exception)
    Call ErrorNoControlado(Aplicacion.uc.GetType.ToString, ex)
  End Sub

  Friend Shared Sub ErrorNoControladoApL(ByVal Aplicacion As tsWPF.ApLineas, ByVal ex As Exception)
    Call ErrorNoControlado(Aplicacion.uc.GetType.ToString, ex)
  End Sub

  Friend Shared Sub ErrorNoControladoAp(ByVal Aplicacion As tsWPF.tsUserControl, ByVal ex As Exception)
    Call ErrorNoControlado(Aplicacion.GetType.ToString, ex)
  End Sub

  Friend Shared Sub ErrorNoControlado(ByVal Aplicacion As String, ByVal ex As Exception)
    ' Any failure from here on, including the service call, is caught and written to
    ' ErroresFTP.log together with the original exception.
    Try

      Dim lImagen As Byte() = Nothing
      Try
        ' A capture failure is ignored, so the report is still sent, with lImagen left as Nothing.
        lImagen = tsWPF.modExtensiones.ObtieneImagen(VentanaInicio, 1, 100)
      Catch
      End Try

      ' The error is written locally first, so it is on disk even if the service call below fails.
      Call Anadelogtxt("ErrorNoControlado " & ex.Message & " --- " & ex.StackTrace & "---" & ex.Message & " --- " & ex.StackTrace, cap.RutaDatos & "Errores.log")
      Dim Tipo As String = "Tipo excepción: " & ex.ToString & Chr(13) + Chr(10)
      Dim exActual As Exception = ex
      ' Do...Loop While runs once for ex itself and then once per InnerException, so a chain of
      ' three exceptions adds three stack traces after the ex.ToString header.
      Do
        Tipo &= exActual.StackTrace & Chr(13) + Chr(10)
        exActual = exActual.InnerException
      Loop While Not IsNothing(exActual)

      ' Report text: assembly version, screen name, member NIF, machine name, message and the
      ' stack chain.
      Dim ds As String = "PelroNix Ver:" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & " Aplicacion: " & Aplicacion & ". NIF Colegiado: " & NIFColegiado & " Nombre Equipo: " & My.Computer.Name & " " & ex.Message & Chr(13) + Chr(10) & "StackTrace: " & Tipo

      Dim cb As ServicioWCFSolderelExterno.WCFSolderelExternoClient = ObtieneWCFSolderelExterno()
      ' The authenticator is built from this same client and sent with the report; a failure in
      ' either step ends in the Catch below.
      Dim Autenticador As Byte() = EnlacePKI.ObtieneAutenticador(cb, 1)
      cb.ComunicaExcepcionConCaptura(Autenticador, NumeroInstalacion, ds, lImagen)

    Catch ex2 As Exception

      ' Logs the reporting failure and the original error together, in a separate file from
      ' Errores.log.
      Call Anadelogtxt("ErrorNoControlado " & ex2.Message & " --- " & ex2.StackTrace & "---" & ex.Message & " --- " & ex.StackTrace, cap.RutaDatos & "ErroresFTP.log")

    End Try
  End Sub

  ''' <summary>
  ''' Local-only counterpart of ErrorNoControlado: it builds the same exception-chain text and
  ''' appends it to Errores.log, and nothing is sent.
  ''' </summary>
  Friend Shared Sub LogErrores(ByVal Aplicacion As String, ByVal ex As Exception)
    Try
      Dim Tipo As String = "Tipo excepción: " & ex.ToString & Chr(13) + Chr(10)
      Dim exActual As Exception = ex
      Do
        Tipo &= exActual.StackTrace & Chr(13) + Chr(10)
        exActual = exActual.InnerException
      Loop While Not IsNothing(exActual)

      Call Anadelogtxt("Ap: " & Aplicacion & " " & ex.Message & " --- " & Tipo, cap.RutaDatos & "Errores.log")
    Catch ex2 As Exception
      Call Anadelogtxt("Ap: " & Aplicacion & " " & ex2.Message & " --- " & ex2.StackTrace, cap.RutaDatos & "Errores.log")
    End Try

  End Sub

  ''' <summary>
  ''' Deletes the stored design whose idFicheroConfiguracion equals idDiseño and commits at once.
  ''' First throws when no row matches, so the id must exist.
  ''' </summary>
  Friend Shared Sub DelegadoEliminarPlantilla(ByVal idDiseño As Integer)
    Dim cn As bdCOASVD.COASVDEntities = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
    cn.ficherosconfiguracion.DeleteObject(cn.ficherosconfiguracion.First(Function(x) x.idFicheroConfiguracion = idDiseño))
    cn.SaveChanges()
  End Sub

  ''' <summary>
  ''' Layout callback of the tsWPF screens. With Guardar, keeps the columns of the grids in Elemento (field, header,
  ''' width, visibility and order) as this member's design NombreDiseño, a ficherosconfiguracion row; otherwise
  ''' applies the member's design, or else the general one (without idColegiado), adding the columns a grid lacks.
  ''' </summary>
  Friend Shared Sub Diseño(ByVal NombreDiseño As String, ByVal Elemento As FrameworkElement, ByVal Guardar As Boolean)
    Dim cn As bdCOASVD.COASVDEntities = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
    ' One query loads this member's row and the general rows (no idColegiado) for the name, and
    ' the list feeds both branches.
    Dim Diseños = cn.ficherosconfiguracion.Where(Function(x) x.NombreFichero = NombreDiseño AndAlso (x.idColegiado.Equals(idColegiado) OrElse Not x.idColegiado.HasValue)).ToList
    Dim Rejillas As List(Of DevExpress.Xpf.Grid.GridControl) = RejillasDe(Elemento)
    If Guardar Then
      ' Saving only writes the member's own row, so general rows are never changed here. A missing
      ' member row is created on the first save.
      Dim fc = Diseños.FirstOrDefault(Function(x) x.idColegiado.HasValue)
      If fc Is Nothing Then
        fc = New bdCOASVD.ficherosconfiguracion With {.NombreFichero = NombreDiseño, .idColegiado = idColegiado}
        cn.ficherosconfiguracion.AddObject(fc)
      End If
      ' Every column of every grid is recorded, keyed by the grid's Name, so grids need distinct
      ' names to be told apart when loading.
      Dim Columnas As New List(Of ColumnaDiseño)
      For Each g In Rejillas
        For Each c In g.Columns
          ' Width is stored as an invariant-culture string, so it reads back the same under any
          ' regional settings.
          Columnas.Add(New ColumnaDiseño With {.Rejilla = g.Name, .FieldName = c.FieldName, .Header = If(c.Header, "").ToString, .Visible = c.Visible,
                                               .Ancho = New GridLengthConverter().ConvertToInvariantString(c.Width), .VisibleIndex = c.VisibleIndex})
        Next
      Next
      ' tsl5 serializes the list to text, which is kept as UTF-8 bytes; loading reverses both
      ' steps for the same type.
      fc.Fichero = System.Text.Encoding.UTF8.GetBytes(tsl5.Utilidades.Serializar(Columnas))
      cn.SaveChanges()
    Else
      ' Descending order puts True before False, so a member row wins over a general one. With
      ' only general rows, the first of them is used.
      Dim fc = Diseños.OrderByDescending(Function(x) x.idColegiado.HasValue).FirstOrDefault
      ' With no stored design, the grids are left as they are.
      If fc Is Nothing Then Exit Sub
      Dim Columnas As List(Of ColumnaDiseño) = tsl5.Utilidades.deserializar(System.Text.Encoding.UTF8.GetString(fc.Fichero), GetType(List(Of ColumnaDiseño)))
      For Each cd In Columnas
        ' Entries for grids no longer under Elemento are skipped. With duplicate grid names, the
        ' first grid found gets them.
        Dim g = Rejillas.FirstOrDefault(Function(x) x.Name = cd.Rejilla)
        If g Is Nothing Then Continue For
        Dim c = g.Columns.FirstOrDefault(Function(x) x.FieldName = cd.FieldName)
        ' A stored column the grid lacks is created from FieldName alone and then given the stored
        ' properties below. Grid columns absent from the design keep their current settings.
        If c Is Nothing Then
          c = New DevExpress.Xpf.Grid.GridColumn With {.FieldName = cd.FieldName}
          g.Columns.Add(c)
        End If
        c.Header = cd.Header
        c.Width = New GridLengthConverter().ConvertFromInvariantString(cd.Ancho)
        c.Visible = cd.Visible
        c.VisibleIndex = cd.VisibleIndex
      Next
    End If
  End Sub

  ''' <summary>Diseño for the screens opened as a tsUserControl.</summary>
  Friend Shared Sub DiseñoAp(ByVal NombreDiseño As String, ByVal Elemento As FrameworkElement, ByVal Guardar As Boolean)
    Diseño(NombreDiseño, Elemento, Guardar)
  End Sub

  ''' <summary>One grid column of a stored design.</summary>
  Public Class ColumnaDiseño
    Public Property Rejilla As String
    Public Property FieldName As String
    Public Property Header As String
    Public Property Ancho As String
    Public Property Visible As Boolean
    Public Property VisibleIndex As Integer
  End Class

  ''' <summary>The grids in Elemento's logical tree, Elemento included.</summary>
  Private Shared Function RejillasDe(ByVal Elemento As DependencyObject) As List(Of DevExpress.Xpf.Grid.GridControl)
    Dim res As New List(Of DevExpress.Xpf.Grid.GridControl)
    If TypeOf Elemento Is DevExpress.Xpf.Grid.GridControl Then res.Add(Elemento)
    For Each h In LogicalTreeHelper.GetChildren(Elemento).OfType(Of DependencyObject)()
      res.AddRange(RejillasDe(h))
    Next
    Return res
  End Function

  ''' <summary>
  ''' Files with HASH "NO DISPONIBLE" are never returned. Files of types other than TFCOAS.AC and
  ''' TFCOAS.FRA always pass. AC and FRA files pass when their name contains nifColegiado. Otherwise
  ''' they pass only when their name contains no NIF of another ArqInter participant of the
  ''' document.
  ''' </summary>
  Friend Shared Function ObtieneFicherosDocumento(ByVal Documento As bdCOASVD.Documentos, ByVal nifColegiado As String) As List(Of bdCOASVD.FicherosColegio)

    Dim lista As New List(Of bdCOASVD.FicherosColegio)
    Dim ListaFra As New List(Of String)

    For Each fc In Documento.FicherosColegio.ToList
      Dim Seguir As Boolean = False
      If fc.HASH <> "NO DISPONIBLE" AndAlso (Not (fc.Enumeraciones.Codigo = "TFCOAS.AC" OrElse fc.Enumeraciones.Codigo = "TFCOAS.FRA") OrElse fc.NombreFichero.Contains(nifColegiado)) Then
        Seguir = True
      Else
        If fc.HASH <> "NO DISPONIBLE" Then
          ' Names are matched by substring. Example: with participants A (this member) and B, an
          ' AC file named with B is dropped, and one named with neither passes.
          Dim ListaNifColArqInt = (From x In fc.Documentos.ArqInter Where x.Colegiados.NIF <> nifColegiado Select x.Colegiados.NIF).ToList
          Seguir = True
          For Each c In ListaNifColArqInt
            If fc.NombreFichero.Contains(c) Then
              Seguir = False
              Exit For
            End If
          Next

        End If
      End If
      If Seguir Then
        ' FRA files are deduplicated by NombreFichero, so the first one met in FicherosColegio
        ' order is kept.
        If fc.Enumeraciones.Codigo = "TFCOAS.FRA" Then
          If ListaFra.Contains(fc.NombreFichero) Then
            Seguir = False
          Else
            ListaFra.Add(fc.NombreFichero)
          End If
        End If
        If Seguir Then lista.Add(fc)
      End If
    Next

    Return lista
  End Function

End Class

''' <summary>
''' Serializable, so the settings object can be serialized together with its path.
''' </summary>
<Serializable()>
Public Class ConfiguracionAP
  ''' <summary>
  ''' Creates RutaDatos with tsl5 when it is missing, then each fixed subfolder. Paths are plain
  ''' concatenations, so RutaDatos must end in a backslash, e.g. "C:\Datos\" gives
  ''' "C:\Datos\FACTURAS\".
  ''' </summary>
  Public Sub Configurar()

    If Not IO.Directory.Exists(RutaDatos) Then tsl5.Utilidades.CreaEstructuraDirectorio(RutaDatos)
    If Not IO.Directory.Exists(RutaDatos & "DOCUMENTOS_SOLDEREL\") Then IO.Directory.CreateDirectory(RutaDatos & "DOCUMENTOS_SOLDEREL\")
    If Not IO.Directory.Exists(RutaDatos & "DOCUMENTOS_COLEGIADOS\") Then IO.Directory.CreateDirectory(RutaDatos & "DOCUMENTOS_COLEGIADOS\")
    If Not IO.Directory.Exists(RutaDatos & "FACTURAS\") Then IO.Directory.CreateDirectory(RutaDatos & "FACTURAS\")
    If Not IO.Directory.Exists(RutaDatos & "AVISOS_COBRO\") Then IO.Directory.CreateDirectory(RutaDatos & "AVISOS_COBRO\")
    If Not IO.Directory.Exists(RutaDatos & "NOTAS_VISADO\") Then IO.Directory.CreateDirectory(RutaDatos & "NOTAS_VISADO\")
    If Not IO.Directory.Exists(RutaDatos & "CERTS\") Then IO.Directory.CreateDirectory(RutaDatos & "CERTS\")

  End Sub

  ''' <summary>
  ''' Root data folder, which must be set before Configurar is called.
  ''' </summary>
  Property RutaDatos As String

End Class
