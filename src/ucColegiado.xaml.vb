' A WPF user control that edits one colegiadosrelacionados row, which links a child colegiado to a
' parent colegiado, inside the ApCabLin header/detail framework. The framework must call
' EstableceApCabLin and ObtieneContexto before anything else, because every query goes through bd;
' it then calls ObtieneDataContext to load or create the row kept in ra, and raises EstadoCambiado
' and ValidarControl while the user works. Certificates live both as certificadosrelacionados rows
' and as NIF_CERTID.bin files under the CERTS folder of cap.RutaDatos.
' BuscaCertificadosRelacionados creates rows for files that have none, and the import, new, renew,
' export and password actions keep files and rows in step before refreshing the control.
Imports System.Data.Objects.SqlClient
Imports bdCOASVD
Imports DevExpress.Xpf.Editors
Imports tsWPF
Imports tsl5
Imports System.IO
Imports PelroNix.Comun
Imports DevExpress.Mvvm.Native
Imports PKICOAS.PKI_SOLDEREL
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Bars

Public Class ucColegiado
    Implements IApCabLin

    ''' <summary>
    ''' Entity context shared by every method here; ObtieneContexto replaces it, so rows loaded from
    ''' an earlier context are not tracked by the new one.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' WithEvents is needed for the Handles clauses below to receive the controller's events once
    ''' EstableceApCabLin assigns it.
    ''' </summary>
    Private WithEvents apCL As ApCabLin
#Disable Warning BC42009 ' La propiedad 'CampoIndice' no implementa todos los parámetros predeterminados de su miembro ' de interfaz duplicado. Para permitir la implementación de una interfaz, el miembro de interfaz no debe tener parámetros opcionales cuando se usan o se implementan.
    ''' <summary>
    ''' Current relation row, assigned only in ObtieneDataContext; EstadoCambiado reads its child id
    ''' and BuscaCertificadosRelacionados adds new certificate rows to its collection.
    ''' </summary>
    Dim ra As colegiadosrelacionados

    ''' <summary>
    ''' In Consulta the three display fields are filled from the child colegiado (First throws if
    ''' the id has no match); in Nuevo they are cleared; any other state leaves them as they are.
    ''' </summary>
    Private Sub apCL_EstadoCambiado(EstadoAnterior As EstadosCablin, EstadoNuevo As EstadosCablin) Handles apCL.EstadoCambiado
        Select Case EstadoNuevo
            Case EstadosCablin.Consulta
                Dim c As Colegiados = (From x In bd.Colegiados Where x.idColegiado = ra.idColegiadoHijo Select x).First
                Me.tbNumCol.EditValue = c.NumeroColegiado
                Me.tbNombre.EditValue = c.Nombre
                Me.tbApellidos.EditValue = c.Apellidos
            Case EstadosCablin.Nuevo
                Me.tbNumCol.EditValue = ""
                Me.tbNombre.EditValue = ""
                Me.tbApellidos.EditValue = ""
        End Select
    End Sub

    ''' <summary>
    ''' Only the nifcolegiadohijo field is checked; the field name comes from the PropiedadesTS read
    ''' late-bound from the sender's parent.
    ''' </summary>
    Private Sub uc_ValidarControl(sender As Object, e As ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
        Dim p As PropiedadesTS = sender.parent.propiedadests
        If p IsNot Nothing Then
            Dim Rel As colegiadosrelacionados = CType(apCL.DataContext, colegiadosrelacionados)
            Select Case p.NombreCampo.ToLower
                Case "nifcolegiadohijo"
                    ' Clearing the previous error first means a corrected value is not still
                    ' flagged by an earlier failure.
                    apCL.ErroresValidacion.EliminaError("nifcolegiadohijo")
                    Dim Nif As String = ""
                    If e.Value IsNot Nothing Then
                        ' When the recalculated value differs from the upper-cased input, it is
                        ' written to the row and returned through ValorOriginalCambiado, so the
                        ' editor shows the corrected text.
                        Nif = tsl5.Utilidades.CalculoLetraCif(e.Value)
                        If Nif <> e.Value.ToString.ToUpper Then
                            Rel.NIFColegiadoHijo = Nif
                            ValorOriginalCambiado = Nif
                        End If
                        'Comprobamos que el cif existe en la BD de colegiados
                        Dim qc = From c In bd.Colegiados Where c.NIF = Nif
                        ' No colegiado with this NIF is a critical error; a match fills the
                        ' display fields and links the child id on the row.
                        If qc.Count = 0 Then
                            ev = New ErrorValidacion(Nothing, sender, "Cif no encontrado en la bd de colegiados.", Nothing, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
                            e.IsValid = False
                        Else
                            Me.tbApellidos.EditValue = qc.First.Apellidos
                            Me.tbNombre.EditValue = qc.First.Nombre
                            Me.tbNumCol.EditValue = qc.First.NumeroColegiado
                            Rel.idColegiadoHijo = qc.First.idColegiado
                        End If
                    End If
                    'Miramos que el colegiado no esté ya dado de alta
                    If apCL.Estado = EstadosCablin.Nuevo Then
                        ' Only for new rows: the same NIF may be linked just once to the same
                        ' parent colegiado.
                        Dim qt = From x In bd.colegiadosrelacionados Where x.NIFColegiadoHijo.ToUpper = Nif And x.idColegiadoPadre = Comun.idColegiado
                        If qt.Any Then
                            ev = New ErrorValidacion(Nothing, sender, "El colegiado ya fue dado de alta.", Nothing, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
                            e.IsValid = False
                        End If
                    End If
                    ' Runs even when the checks above marked the value invalid, and saves any
                    ' certificate rows it creates.
                    BuscaCertificadosRelacionados(Nif, True)
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Creates certificate rows from the .bin files for this NIF. The name is split on underscores,
    ''' so a file named NIF_ID.bin gives CIF NIF and certificate id ID; any text after a second
    ''' underscore is ignored.
    ''' </summary>
    Private Sub BuscaCertificadosRelacionados(Dni As String, Guardar As Boolean)
        Dim Certs() As String = System.IO.Directory.GetFiles(cap.RutaDatos & "CERTS\", Dni & "_*.bin")
        For Each CA In Certs
            Dim CifFichero As String = Path.GetFileNameWithoutExtension(CA).Split("_")(0)
            Dim IdCertificado As String = Path.GetFileNameWithoutExtension(CA).Split("_")(1)
            ' A row is created only when no row with this CIF and certificate id exists and the
            ' certificate's own DocIdentidad equals Dni.
            Dim cra As certificadosrelacionados = (From x In bd.certificadosrelacionados Where x.CIF = CifFichero AndAlso x.CERT_ID = IdCertificado).FirstOrDefault
            Dim b() As Byte = IO.File.ReadAllBytes(CA)

            Try
                ' A file that fails to parse, or any later error, is reported through
                ' ErrorNoControlado and the loop goes on with the next file.
                Dim dc As PKICOAS.PKI_SOLDEREL.DatosCertificado = PKICOAS.PKI_SOLDEREL.ContenedorClavesBinAdatosCertificado(b)

                Dim HexCN = ""
                Dim NombreSuscriptor = ""
                Dim cn As String = dc.Titulo
                Dim npers As String = Nothing
                ' NombreSuscriptor and HexCN, as passed here, feed the name fields and Codigo
                ' below.
                DescomponerCNsuscriptor(cn, NombreSuscriptor, npers, HexCN)
                If cra Is Nothing Then
                    If dc.DocIdentidad = Dni Then
                        Dim NCR As New certificadosrelacionados
                        ' The row is attached through ra's collection, so ra must already be
                        ' loaded by ObtieneDataContext.
                        ra.certificadosrelacionados.Add(NCR)
                        With NCR
                            ' If the NIF does not start with a digit or with X, Y, Z, M, L or K in
                            ' either case, the whole name goes to Apellidos. Otherwise the name is
                            ' read as "Apellidos, Nombre"; a name without a comma makes index 1
                            ' throw, which the Catch reports.
                            If InStr("1234567890XxYyZzMmLlKk", Dni.Substring(0, 1)) = 0 Then
                                .Apellidos = NombreSuscriptor
                            Else
                                .Nombre = NombreSuscriptor.Split(",")(1).Trim
                                .Apellidos = NombreSuscriptor.Split(",")(0).Trim
                            End If
                            .Codigo = "CLG-" & HexCN
                            .CodigoPersonal = dc.NumPersonal
                            .CIF = Dni
                            .Tipo = "CERTIFICADO"
                            .Titulo = dc.Titulo
                            .TipoContenido = dc.TipoContenido
                            .CERT_ID = dc.CertIDhex
                            .FechaCreacion = bdCOASVD.Utilidades.AhoraSqlServer(bd)
                            .FechaValidez = dc.ValidoDesde
                            .FechaCaducidad = dc.ValidoHasta
                            .Contenedor = dc.ContenedorClavesBin
                        End With
                        ' With Guardar set, each new row is saved as soon as it is built rather
                        ' than once after the loop.
                        If Guardar Then bd.SaveChanges()
                    End If
                End If
            Catch ex As Exception
                ErrorNoControlado("BuscaCertificadosRelacionados", ex)
            End Try
        Next

    End Sub

    Public ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "Colegiado"
        End Get
    End Property


    ''' <summary>
    ''' Name of the key whose value the framework passes back to ObtieneDataContext.
    ''' </summary>
    Public ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            Return "idRelacion"
        End Get
    End Property


    Public ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "colegiadosrelacionados"
        End Get
    End Property

    Public Sub EstableceApCabLin(ApCabLin As ApCabLin) Implements IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub

    Public Function ObtieneContexto(dcn As Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
        ' Uses only the first database in the connection data.
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    ''' <summary>
    ''' Every operation is allowed, with no check on the user.
    ''' </summary>
    Public Function ObtienePermisos() As Permisos Implements IApCabLin.ObtienePermisos
        Dim p As New Permisos
        p.Consultar = True
        p.Eliminar = True
        p.Modificar = True
        p.Otros = True
        p.Nuevos = True
        Return p
    End Function


    Private Sub btImportarCertificado_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            ' The pending record is saved first; a True result stops the import.
            If apCL.Guardar(sender, e, False, False) Then Exit Sub
            Dim ofd As New Microsoft.Win32.OpenFileDialog
            ofd.Filter = "Certificado|*.CCER"
            If ofd.ShowDialog = True Then
                If ofd.FileName <> "" Then
                    'Actualizarmos la base de datos
                    Dim Rel As colegiadosrelacionados = CType(apCL.DataContext, colegiadosrelacionados)

                    ' The import receives the existing certificates whose CIF equals the related
                    ' colegiado's NIF.
                    Dim NuevoCertificado As certificadosrelacionados = EnlacePKI.ImportaCertificado(bd, Rel, (From s In bd.certificadosrelacionados Where s.CIF = Rel.Colegiados1.NIF).ToList, ofd.FileName, Rel.NIFColegiadoHijo)
                    'Guardamos el fichero
                    Dim RutaCert As String = cap.RutaDatos & "CERTS\" & Rel.NIFColegiadoHijo & "_" & NuevoCertificado.CERT_ID & ".bin"
                    File.WriteAllBytes(RutaCert, NuevoCertificado.Contenedor)
                    bd.SaveChanges()
                    apCL.RefrescaUC(True, False)
                End If

            End If
        Catch exc As Exception
            MsgBox("Error: " & exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Error Importando Certificado")
        End Try

    End Sub

    Private Sub Exportar_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Uses the row selected in the grid; with nothing selected the failure lands in the
            ' Catch.
            Dim rc As certificadosrelacionados = Me.gcCertificados.CurrentItem
            Dim dc As PKICOAS.PKI_SOLDEREL.DatosCertificado = EnlacePKI.ObtieneDC(rc, True)
            Dim sfd As New Microsoft.Win32.SaveFileDialog
            ' The suggested file name is the certificate's identity document.
            sfd.FileName = dc.DocIdentidad
            sfd.Filter = "Certificados de la organización (.CCER)|*.CCER"
            sfd.DefaultExt = ".CCER"
            If sfd.ShowDialog = True Then
                dc.ExportarAfichGeneral(sfd.FileName, bdCOASVD.Utilidades.AhoraSqlServer(Nothing), "EXPORTACION_ESTANDAR", "", Nothing, True, False)
            End If
        Catch ex As Exception
            ' As in CambiarContrasenna_Click, a cancelled password prompt is not shown.
            If Not ex.Message.ToLower.Contains("cancelado") Then DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    Private Sub CambiarContrasenna_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim rc As certificadosrelacionados = Me.gcCertificados.CurrentItem
            Dim dc As PKICOAS.PKI_SOLDEREL.DatosCertificado = EnlacePKI.ObtieneDC(rc, True)
            ' The re-protected container overwrites the .bin file named from its own document and
            ' certificate id; SaveChanges then persists whatever changes the context holds.
            Dim NuevoCertProt As PKICOAS.PKI_SOLDEREL.DatosCertificado = dc.CambiarContraseña(bdCOASVD.Utilidades.AhoraSqlServer(Nothing))
            Dim RutaCert As String = cap.RutaDatos & "CERTS\" & NuevoCertProt.DocIdentidad & "_" & NuevoCertProt.CertIDhex & ".bin"
            IO.File.WriteAllBytes(RutaCert, NuevoCertProt.ContenedorClavesBin)
            bd.SaveChanges()
        Catch ex As Exception
            ' Messages containing "cancelado" are not shown, so dismissing the password prompt
            ' stays silent.
            If Not ex.Message.ToLower.Contains("cancelado") Then DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        Dim Rel As colegiadosrelacionados = CType(apCL.DataContext, colegiadosrelacionados)
        ' Tab title is "Apellidos Nombre" of the child colegiado; First throws if the id is not
        ' found.
        Dim cbd As Colegiados = (From c In bd.Colegiados Where c.idColegiado = Rel.idColegiadoHijo).First
        Return cbd.Apellidos & " " & cbd.Nombre
    End Function


    Private Sub btNuevoCertificado_ItemClick(sender As Object, e As ItemClickEventArgs)
        ' Same save-first rule as the import; the dialog works on the shared context and the
        ' refresh reloads the grid afterwards.
        If apCL.Guardar(sender, e, False, False) Then Exit Sub
        Dim colk As colegiadosrelacionados = CType(apCL.DataContext, colegiadosrelacionados)
        Dim nc As New dxwAgregarNuevoCertificado(bd, (From x In bd.Colegiados Where x.NIF = colk.NIFColegiadoHijo).First, colk)
        nc.ShowDialog()
        apCL.RefrescaUC(True, False)
    End Sub

    ''' <summary>
    ''' No auxiliary data sources are loaded for this control.
    ''' </summary>
    Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares

    End Sub


    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
        ' A Nothing key means a new record, whose parent is the current idColegiado; the grid is
        ' left untouched in that case.
        If ValorCampoIndice Is Nothing Then
            'nuevo 
            ra = New colegiadosrelacionados
            ra.idColegiadoPadre = idColegiado
        Else
            'existente
            Dim Indice As Integer = CInt(ValorCampoIndice)
            ra = (From x In bd.colegiadosrelacionados Where x.idRelacion = Indice).First
            'Buscamos los certificados existentes a partir de los ficheros
            BuscaCertificadosRelacionados(ra.Colegiados1.NIF, True)
            'Mostramos en el grid sólamente los certificados de los colegiados asociados
            Dim Lc2 As List(Of certificadosrelacionados) = (From x In bd.certificadosrelacionados Where x.CIF = ra.Colegiados1.NIF).ToList
            ' Rows whose .bin file is missing from the CERTS folder are left out of the grid.
            Dim Lcs2 As List(Of certificadosrelacionados) = Lc2.Where(Function(x) x.ExisteFicheroCertificado(cap.RutaDatos & "CERTS\")).ToList
            Me.gcCertificados.ItemsSource = Lcs2
        End If
        Return ra
    End Function

    ''' <summary>
    ''' Unlike the import and new actions, no save is attempted first; any error is shown in a
    ''' message box.
    ''' </summary>
    Private Sub btRenovarCertificado_ItemClick(sender As Object, e As ItemClickEventArgs)
        Try
            Dim colk As colegiadosrelacionados = CType(apCL.DataContext, colegiadosrelacionados)
            EnlacePKI.GeneraCertificado(bd, "", (From x In bd.Colegiados Where x.NIF = colk.NIFColegiadoHijo).First, True, colk)
            apCL.RefrescaUC(True, False)

        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")

        End Try

    End Sub

End Class
