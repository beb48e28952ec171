' Works as a settings tab hosted by a tsWPF.ApCabLin and edits one Colegiados record, keyed by
' idColegiado, to choose the theme and the data folder. The host passes its ApCabLin through
' EstableceApCabLin, then calls ObtieneContexto, which opens the database context that the combo
' loader, the record loader and the theme handler all query, so it must run first. Picking a theme
' applies it at once and stores its id on the record. A new data folder takes effect only after
' saving, when it is added to the shared configuration, written to disk and the program restarts.
Imports System.Windows
Imports tsWPF.Utilidades.Varias
Imports bdCOASVD

Public Class ucPersonalizacion
    Implements tsWPF.IApCabLin


#Region "Indica el titulo de la pestaña"
    ReadOnly Property Titulo() As String Implements tsWPF.IApCabLin.Titulo
        Get
            Return "Personalizacion"
        End Get
    End Property
#End Region

#Region "Indica el campo del indice para hacer filtros en la extraccion del registro activo"
    ReadOnly Property CampoIndice() As String Implements tsWPF.IApCabLin.CampoIndice
        Get
            Return "idColegiado"
        End Get
    End Property
#End Region

#Region "Indica el nombre de la tabla 'principal' de la pestaña"
    ReadOnly Property NombreTablaBase() As String Implements tsWPF.IApCabLin.NombreTablaBase
        Get
            Return "Colegiados"
        End Get
    End Property
#End Region

#Region "Establece el ApCabLin con el que estamos trabajando"

    Sub EstableceApCabLin(ApCabLin As tsWPF.ApCabLin) Implements tsWPF.IApCabLin.EstableceApCabLin
        ' apCL is declared WithEvents, so assigning it here hooks up the CampoActualizado and
        ' DespuesGuardar handlers below; until then they never fire.
        apCL = ApCabLin
    End Sub

#End Region


#Region "Obtiene contexto"
    Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements tsWPF.IApCabLin.ObtieneContexto
        ' Only the first database in the connection data is used, and the context is kept in bd
        ' for every later query in this control.
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function
#End Region


#Region "Obtiene permisos"
    Function ObtienePermisos() As tsWPF.Permisos Implements tsWPF.IApCabLin.ObtienePermisos
        ' The tab allows only viewing and editing, with no new records, deletions or other
        ' actions.
        Dim permisos = New tsWPF.Permisos
        permisos.Consultar = True
        permisos.Eliminar = False
        permisos.Modificar = True
        permisos.Otros = False
        permisos.Nuevos = False
        Return permisos
    End Function
#End Region


#Region "Obtiene título de la pestaña"
    Function ObtieneTituloPestaña() As String Implements tsWPF.IApCabLin.ObtieneTituloPestaña
        Return ""
    End Function
#End Region


#Region "Establece los origenes de datos de los combo"
    Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements tsWPF.IApCabLin.EstableceOrigenDatosAuxiliares

        ' Loads the TEMAS enumeration entries, sorted by Orden, into the theme combo; its edit
        ' value is then matched against idEnumeracion in cbTema_EditValueChanged.
        cbTema.ItemsSource = bd.Enumeraciones.Where(Function(t) t.GruposEnumeraciones.Grupo = "TEMAS").OrderBy(Function(t) t.Orden).ToList()

    End Sub
#End Region


#Region "Obtiene el data context con los datos"
    Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements tsWPF.IApCabLin.ObtieneDataContext
        Try
            ' A non-numeric key makes CInt throw, and a missing row makes First throw; both reach
            ' the Catch, which shows the error and returns Nothing.
            Dim vo As Integer = CInt(ValorCampoIndice)
            Dim reg As Colegiados = bd.Colegiados.Where(Function(r) r.idColegiado = vo).First()

            ' The folder editor is filled from the shared configuration, not from the record.
            beRutaDatos.EditValue = Comun.cap.RutaDatos
            Return reg

        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, "Error en EstableceDataContext")
            Return Nothing
        End Try
    End Function
#End Region


#Region "Variables privadas"
    Private bd As bdCOASVD.COASVDEntities
    Private WithEvents apCL As tsWPF.ApCabLin

#End Region


    Private Sub apCL_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles apCL.CampoActualizado

    End Sub

    Private Sub cbTema_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        ' sender is late-bound here, so its edit value must convert to Integer or this line
        ' throws.
        Dim vp As Integer = sender.editvalue
        Dim Tema As Enumeraciones = bd.Enumeraciones.First(Function(x) x.idEnumeracion = vp)
        ' The theme name comes from ValorAlfabetico1 and applies to the whole application
        ' immediately, even if the record is never saved.
        DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName = Tema.ValorAlfabetico1
        ' Setting idTema on the bound record lets the host's save persist the choice.
        DirectCast(apCL.DataContext, Colegiados).idTema = vp
    End Sub

    Private Sub beRutaDatos_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Dim fbd As New Windows.Forms.FolderBrowserDialog

        Dim dr As Windows.Forms.DialogResult = fbd.ShowDialog()
        If dr = Windows.Forms.DialogResult.OK Then
            ' Rejects paths whose text after the first colon is shorter than two characters; "C:\"
            ' splits to "\" (length 1), so a drive root is refused.
            If fbd.SelectedPath.Contains(":") AndAlso fbd.SelectedPath.Split(":"c)(1).Length < 2 Then
                DevExpress.Xpf.Core.DXMessageBox.Show("La ruta de datos no puede ser " & fbd.SelectedPath)
            Else
                Dim ruta As String = fbd.SelectedPath
                ' Ensures a trailing backslash, so "D:\Datos" is stored as "D:\Datos\".
                If Not ruta.EndsWith("\") Then
                    ruta &= "\"
                End If
                beRutaDatos.EditValue = ruta
            End If
        End If
    End Sub


    Private Sub apCL_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, Cancelar As Boolean) Handles apCL.DespuesGuardar
        Try
            Dim RutaDatosNueva As String
            RutaDatosNueva = beRutaDatos.EditValue

            ' The comparison ignores case, so "d:\datos\" against "D:\Datos\" counts as no change
            ' and nothing happens.
            If Not Comun.cap.RutaDatos.ToLower() = RutaDatosNueva.ToLower() Then
                If PrevInstance() Then
                    DevExpress.Xpf.Core.DXMessageBox.Show("Para poder cambiar la ubicación de datos es necesario que solo esté ejecutándose una sola instancia del programa", "Atención", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Else
                    Dim NombreFicheroConfiguración As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\COASVD\COASVDConfig.xml"

                    ' A missing folder is created first, and it must then be empty before the
                    ' change goes ahead.
                    If Not IO.Directory.Exists(RutaDatosNueva) Then
                        IO.Directory.CreateDirectory(RutaDatosNueva)
                    End If

                    If IO.Directory.GetFiles(RutaDatosNueva).Count > 0 OrElse IO.Directory.GetDirectories(RutaDatosNueva).Count > 0 Then
                        DevExpress.Xpf.Core.DXMessageBox.Show("El directorio de datos debe estar vacio.", "Atención", MessageBoxButton.OK, MessageBoxImage.Exclamation)

                    Else

                        If DevExpress.Xpf.Core.DXMessageBox.Show("¿Está seguro de querer cambiar la ubicación de los datos?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                            ' The new path is appended after a "|" instead of replacing the old
                            ' one; "C:\Viejo\" becomes "C:\Viejo\|D:\Nuevo\".
                            Comun.cap.RutaDatos &= "|" & RutaDatosNueva
                            tsl5.Utilidades.Serializar(Comun.cap, NombreFicheroConfiguración, False)
                            ' Restart launches a new process, and Environment.Exit then ends this
                            ' one at once.
                            Windows.Forms.Application.Restart()
                            Environment.Exit(0)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' An active splash screen is closed first so the error message can be seen, then the
            ' process exits.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then
                DevExpress.Xpf.Core.DXSplashScreen.Close()
            End If
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
            Environment.Exit(0)
        End Try
    End Sub

End Class
