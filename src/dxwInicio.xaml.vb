Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Core
Imports tsl5
Imports tsl5.Ficheros
Imports tsl5.Utilidades
Imports tsl5.Datos
Imports tsWPF
Imports bdCOASVD
Imports tsZIP
Imports PelroNix.Comun

''' <summary>
''' Startup window: when loaded, it sets up the local data folder, logs the user in through a login
''' dialog and a web service, and finds the member record in the central database. It then registers
''' a session row that a timer refreshes, and imports data from an older local database if one is
''' present. Menu handlers open views that use the shared connection list dcn, the configuration cap
''' and the member id idColegiado, all of which CargaConfiguracionAplicacion fills. For this reason
''' the handlers only work after loading has completed. The session row is created by
''' TareasTemporizador and removed when the window closes.
''' </summary>
Public Class dxwInicio

#Region " Ambito."

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, not the UI thread. It is started
    ''' only after a member record is found, with a 30 000 ms interval, so it never ticks before
    ''' NIFColegiado is known.
    ''' </summary>
    Private WithEvents Temporizador As New Timers.Timer
    ''' <summary>
    ''' Guards CargaConfiguracionAplicacion so its body runs at most once, even if Loaded is raised
    ''' again for this window.
    ''' </summary>
    Private ConfiguracionCargada As Boolean

#End Region

#Region " Constructor de la clase."

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        Try
            InitializeComponent()

            tbVersion.Text = "Versión: " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
            ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        Catch ex As Exception
            ' An exception whose code matches the cancellation pattern ends the process quietly
            ' with exit code 0, without any message.
            If PKICOAS.TSException.Es(ex, "PROCESO_CANCELADO.*") Then
                Environment.Exit(0)
            Else
                MessageBox.Show(ex.Message & vbCrLf & ex.StackTrace, "en dxwinicio new")
            End If
        End Try

    End Sub

#End Region

#Region " Eventos."

    ''' <summary>
    ''' Stops the timer before deleting the session row. A later tick would otherwise find the row
    ''' missing, and TareasTemporizador would insert a new one. Any failure, such as First finding
    ''' no matching row, only goes to debug output.
    ''' </summary>
    Private Sub dxwInicio_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed

        Try

            Temporizador.Stop()

            ' An idSesion of 0 means no session row has been registered yet, so there is nothing
            ' to delete.
            If bdCOASVD.Utilidades.idSesion > 0 Then

                Dim CnEliminar As New bdCOASVD.COASVDEntities
                CnEliminar = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)

                CnEliminar.DeleteObject((From x As bdCOASVD.Sesiones In CnEliminar.Sesiones Where x.idSesion = bdCOASVD.Utilidades.idSesion).First)
                CnEliminar.SaveChanges()
            End If

        Catch ex As Exception
            System.Diagnostics.Debug.Write(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Publishes this window through the globals dxwIni and VentanaInicio and runs the one-time
    ''' configuration and login. It then styles the three navigation groups and runs a reception
    ''' pass with True. CargaConfiguracionAplicacion ends the process on its own failures, so the
    ''' later steps run only after a successful load.
    ''' </summary>
    Private Sub dxwInicio_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try

            dxwIni = Me ' Sacamos a global la referencia al formulario padre una vez cargado. 

            ' Carga la config o la pide.
            CargaConfiguracionAplicacion()

            ' FindResource throws when the key is missing. The Catch below reports that as an
            ' error instead of leaving the groups unstyled.
            nvgBaseDatos.Style = FindResource("EstiloGrupo")
            nvgUtilidades.Style = FindResource("EstiloGrupo")
            nvgVisadoDigital.Style = FindResource("EstiloGrupo")

            VentanaInicio = Me

            'Para desarrollo:
            Recepcion.Recibir(Me, True)

        Catch ex As Exception
            DXMessageBox.Show(tsl5.Utilidades.ObtieneMensajeExcepcionCompleto(ex), "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Promotores and Colaboradores open the same ucEntidades view type. The two handlers differ
    ''' only in the key string passed to AbrirUcL.
    ''' </summary>
    Private Sub PromotoresClick(sender As Object, e As EventArgs) Handles nvPromotores.Click

        Dim ucEnt As New ucEntidades()

        tsWPF.ApLineas.AbrirUcL(ucEnt, Me.grupodoc, dcfg, dcn, dsc, "Promotores", False, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoApL, Nothing)

    End Sub

    Private Sub ColaboradoresClick(sender As Object, e As EventArgs) Handles nvColaboradores.Click

        Dim ucEnt As New ucEntidades()

        tsWPF.ApLineas.AbrirUcL(ucEnt, Me.grupodoc, dcfg, dcn, dsc, "Colaboradores", False, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoApL, Nothing)

    End Sub

    ''' <summary>
    ''' Both work lists use ucTrabajos. TrabajosVisado selects which list it shows, True here and
    ''' False in TrabajosRegistro, and the AbrirUcL overload used takes an extra numeric argument of
    ''' 1.
    ''' </summary>
    Private Sub TrabajosVisadoClick(sender As Object, e As EventArgs) Handles nvTrabajosVisado.Click

        Dim ucTrab As New ucTrabajos()

        ucTrab.TrabajosVisado = True

        tsWPF.ApLineas.AbrirUcL(ucTrab, grupodoc, dcfg, dcn, 1, dsc, "TrabajosVisado", False, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoApL, Nothing)

    End Sub

    Private Sub TrabajosRegistroClick(sender As Object, e As EventArgs) Handles nvTrabajosRegistro.Click

        Dim ucTrab As New ucTrabajos()

        ucTrab.TrabajosVisado = False

        tsWPF.ApLineas.AbrirUcL(ucTrab, grupodoc, dcfg, dcn, 1, dsc, "TrabajosRegistro", False, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoApL, Nothing)

    End Sub

    ''' <summary>
    ''' Unlike the other list views, this one passes True as the boolean argument of AbrirUcL and
    ''' reports failures through ErrorNoControlado.
    ''' </summary>
    Private Sub nvColegiados_Click(sender As Object, e As EventArgs) Handles nvColegiados.Click

        Try

            Dim ucCol As New ucColegiados

            tsWPF.ApLineas.AbrirUcL(ucCol, grupodoc, dcfg, dcn, dsc, "ucColegiados", True, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoApL, Nothing)

        Catch ex As Exception
            Comun.ErrorNoControlado("nvColegiados_Click", ex)
        End Try

    End Sub

    Private Sub nvEnvioDocumentos_Click(sender As Object, e As EventArgs) Handles nvEnvioDocumentos.Click
        ' Comprueba si hay ficheros pendientes de enviar a SOLDEREL 

        Envios.Enviar(Me)

    End Sub

    ''' <summary>
    ''' Passes False, whereas the Loaded handler calls Recibir with True.
    ''' </summary>
    Private Sub nvRecepDocumentos_Click(sender As Object, e As EventArgs) Handles nvRecepDocumentos.Click

        Recepcion.Recibir(Me, False)

    End Sub

    ''' <summary>
    ''' Opens through the header/lines helper and passes idColegiado, which is only set after a
    ''' member has been found during loading.
    ''' </summary>
    Private Sub nvPersonalización_Click(sender As Object, e As EventArgs) Handles nvPersonalización.Click

        Dim ucPers As New ucPersonalizacion()

        tsWPF.ApCabLin.AbrirUcCL(ucPers, grupodoc, Nothing, dcfg, dcn, 0, dsc, "", idColegiado, True, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoApCL)

    End Sub

    ''' <summary>
    ''' Ctrl plus the numeric-keypad + or − zooms the whole docking area in 0.05 steps. For example,
    ''' starting at scale 1, three presses of Ctrl+Add give 1.15 and one Ctrl+Subtract then gives
    ''' 1.10.
    ''' </summary>
    Private Sub dxwInicio_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

        ' The modifier test is an exact match, so Ctrl+Shift with these keys does not zoom.
        If (e.Key = Key.Subtract Or e.Key = Key.Add) And Keyboard.Modifiers = ModifierKeys.Control Then

            Dim elemento As Object = FocusManager.GetFocusedElement(Me)

            ' Tag is read late-bound. When focus is in an element tagged "webbrower", the event is
            ' left unhandled so that element receives the keys itself.
            If elemento IsNot Nothing AndAlso elemento.tag <> "webbrower" Then

                ' Reuses the ScaleTransform already on the layout manager so zoom steps
                ' accumulate. A new transform at 1:1 is created and attached only when none is
                ' present.
                Dim escala As ScaleTransform = TryCast(DockLayoutManager1.LayoutTransform, ScaleTransform)
                If escala Is Nothing Then
                    escala = New ScaleTransform(1, 1)
                    DockLayoutManager1.LayoutTransform = escala
                End If

                If e.Key = Key.Add Then
                    escala.ScaleX += 0.05
                    escala.ScaleY += 0.05
                Else
                    escala.ScaleX -= 0.05
                    escala.ScaleY -= 0.05
                End If

                ' Passing Nothing to BeginAnimation removes any running animation on the property,
                ' so the new local ScaleX and ScaleY values are what get displayed.
                escala.BeginAnimation(ScaleTransform.ScaleXProperty, Nothing)
                escala.BeginAnimation(ScaleTransform.ScaleYProperty, Nothing)
                ' Marking the event handled stops the key from also reaching the focused control.
                e.Handled = True

            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes the embedded PDF resource to a new randomly named file in RutaTemporal and opens it
    ''' with the shell's default handler for PDF files.
    ''' </summary>
    Private Sub nvManual_Click(sender As Object, e As EventArgs) Handles nvManual.Click

        Dim FicTemp = ObtieneFicheroAleatorio(RutaTemporal, "pdf")

        PKICOAS.UtilsBArray.Array2Fichero(My.Resources.Manual_de_usuario_de_Visado_Digital_2_0, "", FicTemp, False)

        System.Diagnostics.Process.Start(FicTemp)

    End Sub

    ''' <summary>
    ''' Opens a fixed help page in the default browser through the shell.
    ''' </summary>
    Private Sub nvFAQ_Click(sender As Object, e As EventArgs) Handles nvFAQ.Click

        System.Diagnostics.Process.Start("https://colegio.example/Pagina.aspx?id=23593&h=t")

    End Sub

    Private Sub nvGuiaVisado_Click(sender As Object, e As EventArgs) Handles nvGuiaVisado.Click

        System.Diagnostics.Process.Start("https://colegio.example/Fichero.aspx?id=37563&ab=nt")

    End Sub

#End Region

#Region " Métodos privados de inicio."

    ''' <summary>
    ''' Registers or refreshes this user's session row. Timestamps come from the database server's
    ''' GETDATE(), not the client clock. The method does its work synchronously and returns an
    ''' already completed task: True on success, False on any exception. The result is not used by
    ''' Temporizador_Elapsed.
    ''' </summary>
    Private Function TareasTemporizador() As Task(Of Boolean)

        Try

            ' Graba en la tabla "Sesiones" el inicio de sesión y del que ha salido del sistema

            Dim Componente As New bdCOASVD.COASVDEntities
            Componente = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)

            Dim FechaActual As DateTime

            FechaActual = Componente.ExecuteStoreQuery(Of DateTime)("SELECT GETDATE() AS CurrentDateTime").First

            ' OrElse skips the query when no session exists yet. A row that has disappeared, for
            ' example one deleted by the Closed handler, also leads to a fresh insert instead of
            ' an update.
            If bdCOASVD.Utilidades.idSesion = 0 OrElse Not (From x As bdCOASVD.Sesiones In Componente.Sesiones Where x.idSesion = bdCOASVD.Utilidades.idSesion).Any Then

                ' The client address is taken as the server sees it, through
                ' CONNECTIONPROPERTY('client_net_address'), not from the local network
                ' configuration.
                Dim ipaddress As String = Componente.ExecuteStoreQuery(Of String)("select CONNECTIONPROPERTY('client_net_address') AS client_net_address").First
                Dim sesion As New bdCOASVD.Sesiones With {
                    .FechaInicio = FechaActual,
                    .Usuario = NIFColegiado,
                    .FechaAutenticacion = FechaActual,
                    .ip = ipaddress
                    }

                Componente.Sesiones.AddObject(sesion)
                Componente.SaveChanges()
                ' Reads the saved row's key back into the shared idSesion, so later ticks and the
                ' Closed handler address this same row.
                bdCOASVD.Utilidades.idSesion = sesion.idSesion
            Else
                ' For an existing session, each tick only moves FechaAutenticacion to the current
                ' server time. This acts as a keep-alive every 30 seconds.
                Dim sesion = (From x As bdCOASVD.Sesiones In Componente.Sesiones Where x.idSesion = bdCOASVD.Utilidades.idSesion).First
                sesion.FechaAutenticacion = FechaActual
                Componente.SaveChanges()
            End If

            Return Task.FromResult(True)

        Catch ex As Exception

            Return Task.FromResult(False)

        End Try

    End Function

    ''' <summary>
    ''' Runs once per window. It sets up the temporary and data folders, repeats the login until the
    ''' service accepts the credentials and a member record matches, then starts the session timer,
    ''' applies the theme and registers the local database. On the first run it also imports a
    ''' legacy local database. Any error other than a cancellation is logged and shown. Every error,
    ''' cancellation included, ends the process.
    ''' </summary>
    Private Sub CargaConfiguracionAplicacion()

        ' 25/09/2024:
        ' De momento la vamos a meter en el ámbito de la ventana porque sino se cruza con los atributos en la carga del proyecto.
        ' Yo creo que es porque estas habiendo variables globales en el whatcher del Visual Studio.

        Dim colRelacionado As bdCOASVD.colegiadosrelacionados

        Dim sUsu As String = ""
        Dim sPwd As String = ""
        Dim idTema As Integer?

        ' Para que lo de abajo sólo lo llame una vez.
        If Not ConfiguracionCargada Then

            ' Set before any work starts, so the block cannot run a second time.
            ConfiguracionCargada = True
            ' Records a data folder created here for the folder dialog, so the Finally block can
            ' remove it if it is left empty.
            Dim DirectorioNuevo As Boolean
            Dim DirectorioCreadoBorrar As String = ""

            Try

                If Not IO.Directory.Exists(RutaTemporal) Then
                    IO.Directory.CreateDirectory(RutaTemporal)
                End If
                EliminaDirectorio(RutaTemporal, True)

                EnlacePKI.aColegiado()

                ' *********************************************************************************
                ' 1. Creamos el directorio y el fichero de configuración del la aplicación.
                ' *********************************************************************************

                AñadeBdSOLDEREL()

                ' The per-user configuration file lives under the roaming application-data folder.
                ' Its absence marks a first run.
                Dim f As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\COASVD\COASVDConfig.xml"
                If Not IO.Directory.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\COASVD\") Then
                    IO.Directory.CreateDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\COASVD\")
                End If

                ' First run: the user must pick an empty data folder before the configuration file
                ' is written.
                If Not IO.File.Exists(f) Then ' Si no existe el directorio de configuración y el fichero se para que hagan la primera puesta en marcha.

                    ' Obliga al usuario a que elija la ruta donde se irán todos los datos
                    Dim DirectorioVacio As Boolean = False

                    Dim frmfb As New Windows.Forms.FolderBrowserDialog
                    DirectorioCreadoBorrar = f.Split("\")(0) & "\COASVD"
                    frmfb.SelectedPath = DirectorioCreadoBorrar
                    frmfb.Description = "Seleccione la ruta donde se guardarán los datos."

                    ' The suggested folder is created so the dialog can preselect it.
                    ' DirectorioNuevo then marks it for cleanup in Finally.
                    If Not IO.Directory.Exists(frmfb.SelectedPath) Then
                        DirectorioNuevo = True
                        System.IO.Directory.CreateDirectory(frmfb.SelectedPath)
                    End If

                    ' Repeats until the chosen folder has no files and no subfolders. Cancel
                    ' throws the cancellation code, which the outer Catch turns into a silent
                    ' exit. A freshly created suggested folder is empty and is accepted on the
                    ' first try.
                    Do

                        Dim res = frmfb.ShowDialog()

                        If res = Windows.Forms.DialogResult.Cancel Then
                            Throw New PKICOAS.TSException("Cancelar", "PROCESO_CANCELADO.ESTABLECIENDO_RUTA_DATOS")
                        End If

                        If Not IO.Directory.Exists(frmfb.SelectedPath) Then
                            CreaEstructuraDirectorio(frmfb.SelectedPath)
                        End If

                        ' Comprueba si la ruta está vacía.
                        DirectorioVacio = IO.Directory.GetFiles(frmfb.SelectedPath).Count = 0 And IO.Directory.GetDirectories(frmfb.SelectedPath).Count = 0
                        If Not DirectorioVacio Then
                            Call MsgBox("El directorio de datos debe estar vacio.", MsgBoxStyle.Exclamation, "Atención")
                        End If

                    Loop Until DirectorioVacio
                    ' Only reached with an empty folder. Serializar then creates the configuration
                    ' file holding that path.
                    cap.RutaDatos = frmfb.SelectedPath

                    ' Crea el directorio y el fichero de configuración.
                    Serializar(cap, f, False)

                Else
                    ' Deserializa el fichero de configuración con la ruta hacia los datos.
                    cap = DeserializaFichero(f, cap.GetType)

                End If

                ' Si no acaba en \ añade uno.
                If Not cap.RutaDatos.EndsWith("\") Then
                    ' Later paths are built by plain concatenation, such as RutaDatos &
                    ' "LocalVD.mdf" and RutaDatos & "CERTS\", so they rely on this trailing
                    ' separator. For example, "D:\Datos" becomes "D:\Datos\".
                    cap.RutaDatos = cap.RutaDatos & "\"
                End If

                ' A path of the form "old|new" asks for the data to be moved. Because the
                ' separator was appended above, "D:\A|E:\B" becomes "D:\A|E:\B\", giving ruta
                ' "D:\A" and rutaNueva "E:\B\".
                If cap.RutaDatos.Contains("|") Then

                    Try

                        Dim ruta = cap.RutaDatos.Split("|")(0)
                        Dim rutaNueva = cap.RutaDatos.Split("|")(1)
                        DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)

                        DXSplashScreen.SetState("Copiando archivos a la nueva ruta de datos, por favor espere ...")
                        CopiaDirectorio(ruta, rutaNueva, True, True)

                        cap.RutaDatos = rutaNueva
                        ' The new path is saved before the user is asked about deleting the old
                        ' folder, so it is kept whichever answer is given.
                        Serializar(cap, f, False)

                        DXSplashScreen.Close()
                        If DXMessageBox.Show($"¿Desea eliminar los datos de la antigua ubicación de datos ({ruta})", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                            System.IO.Directory.Delete(ruta, True)
                        End If

                    Catch ex As Exception
                        ' A copy failure is reported and startup continues, while the splash
                        ' screen is still closed.
                        If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                        DXMessageBox.Show(ex.Message, "Error")
                    End Try

                End If

                ' *********************************************************************************
                ' 2. Comprobamos que tenemos la clave de acceso a la base de datos de SOLDEREL.
                ' Comprobamos si tenemos la clave maestra del usuario. Sino la cogemos de BDCOAS 
                ' *********************************************************************************

                Dim cid As tsWPF.dxwIdentificacion = Nothing

                cap.Configurar()

                Dim ver = $"{System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString}.{System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString}"

                ' The outer loop repeats the whole login until a member record matches. The inner
                ' loop repeats the dialog until the web service accepts the credentials. Each Exit
                ' While leaves only the innermost loop.
                While True

                    While True

                        Try

                            ' A new dialog is built on every attempt, because the failure handlers
                            ' close the previous one.
                            cid = New tsWPF.dxwIdentificacion("https://www.colegio.example/restContrasena.aspx") With {
                                .Version = $"Versión: {System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString}"
                                }
                            cid.Owner = Me
                            Dim res = cid.ShowDialog()

                            ' Identifica al colegiado 
                            DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                            DXSplashScreen.SetState("Conectando al servidor SOLDEREL...")

                            ' If the dialog reports Cancelar, the process ends with exit code 0
                            ' after the splash screen is closed.
                            If Not cid.Cancelar Then

                                ' An empty user field gives "". The password is hashed with SHA1
                                ' after a fixed prefix. If the password field has no value,
                                ' ToString throws, the error is ignored, and sPwd keeps the value
                                ' it had before.
                                sUsu = If(cid.teUsuario.EditValue Is Nothing, "", cid.teUsuario.EditValue.ToString)
                                Try
                                    sPwd = tsl5.crypt.SHA1("GarsaNor." & cid.pbeContrasenna.EditValue.ToString)
                                Catch
                                End Try

                                ' Set only for user names containing a slash, and only when a
                                ' specific local folder does not exist.
                                DesdeSOLDEREL = sUsu.Contains("/") AndAlso Not IO.Directory.Exists("c:\jalberen.tfs")

                                Dim mi As ServicioWCFSolderelExterno.WCFSolderelExternoClient = ObtieneWCFSolderelExterno()
                                ' The authenticator bytes from EnlacePKI go with the user, hash
                                ' and version to mi.aaaa. It returns the database settings as JSON
                                ' in sbd and may leave error text in serr.
                                Dim au() As Byte = EnlacePKI.ObtieneAutenticador(mi, 1)
                                Dim serr As String = ""
                                Dim idUsuarioSOLDEREL As Integer? = Nothing
                                Dim sbd As String = mi.aaaa(au, sUsu, sPwd, ver, idUsuarioSOLDEREL, serr)

                                ' Any error text becomes an exception handled below. Text
                                ' containing "CADUCADA" leads to the offer to reset the password.
                                If serr <> "" Then
                                    Throw New Exception(serr)
                                Else
                                    EstableceBdSOLDEREL(sbd)
                                End If

                                ' For a name like "op/12345", "op" becomes UsuarioSOLDEREL and
                                ' "12345" becomes sUsu, which is used for the member lookup.
                                ' idUsuario receives the id the service returned.
                                If sUsu.Contains("/") Then

                                    UsuarioSOLDEREL = sUsu.Split("/")(0)
                                    ' Y el idUsuario de la aplicación de SOLDEREL.
                                    idUsuario = idUsuarioSOLDEREL
                                    ' recupera el usuario. 
                                    sUsu = sUsu.Split("/")(1)
                                    ' In this case the server and port just set by
                                    ' EstableceBdSOLDEREL are replaced with fixed values.
                                    If DesdeSOLDEREL Then
                                        bdCOASVD.Utilidades.bdSOLDEREL.Servidor = "203.0.113.22"
                                        bdCOASVD.Utilidades.bdSOLDEREL.Puerto = 1433
                                    End If
                                End If

                                Exit While

                            Else
                                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                                Environment.Exit(0)
                            End If

                        Catch ex As ServiceModel.CommunicationException
                            ' Connection failures name the configured server, close the dialog and
                            ' let the inner loop show the login again.
                            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                            DXMessageBox.Show("No se ha podido conectar con el servidor " & bdCOASVD.Utilidades.bdSOLDEREL.Servidor & " del SOLDEREL. Esto puede ser debido a la configuración de su cortafuegos o de su antivirus.", "Atención", MessageBoxButton.OK)
                            cid.Close() ' <- Sólo es necesario cerrarlo si está en modal.

                        Catch ex As Exception
                            If DXSplashScreen.IsActive Then DXSplashScreen.Close()

                            Dim msg As String = ex.Message

                            ' ToUpper makes the "CADUCADA" check case-insensitive.
                            If msg.ToUpper().Contains("CADUCADA") Then

                                Dim msgResult = DXMessageBox.Show($"La contraseña utilizada está caducada. ¿Desea crear una nueva contraseña desde la web del SOLDEREL?", "Atención", MessageBoxButton.YesNo)
                                If msgResult = MessageBoxResult.Yes Then
                                    Process.Start("https://www.colegio.example/restContrasena.aspx")
                                End If
                            Else
                                DXMessageBox.Show(ex.Message, "Atención", MessageBoxButton.OK)
                            End If

                            cid.Close() ' <- Sólo es necesario cerrarlo si está en modal.

                        End Try

                    End While

                    ' The placeholder context is replaced by NuevaConexion. If that fails, one
                    ' retry is made with the fixed server and port. A second failure reaches the
                    ' outer Catch and ends the process.
                    Dim cn As New bdCOASVD.COASVDEntities

                    Try
                        cn = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
                    Catch ex As Exception
                        bdCOASVD.Utilidades.bdSOLDEREL.Servidor = "203.0.113.22"
                        bdCOASVD.Utilidades.bdSOLDEREL.Puerto = 1433

                        cn = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
                    End Try

                    ' Matches either the tax id or the member number, so the user may log in with
                    ' either. Only the first match is used below.
                    Dim cv = (From x As bdCOASVD.Colegiados In cn.Colegiados Where x.NIF = sUsu Or x.NumeroColegiado = sUsu).ToList

                    If cv.Count > 0 Then

                        NIFColegiado = cv.First.NIF
                        idColegiado = cv.First.idColegiado

                        ' Registers the session right away. TareasTemporizador completes before
                        ' returning, so this first call finishes before the timer starts its
                        ' 30-second cycle.
                        Temporizador_Elapsed(Nothing, Nothing) ' Ejecuta la primera ejecución.

                        Temporizador.Interval = 30000
                        Temporizador.Start()
                        ' Slash-style logins get installation number "0000". Other logins use the
                        ' member's own installation number.
                        If UsuarioSOLDEREL <> "" Then
                            NumeroInstalacion = "0000"
                        Else
                            NumeroInstalacion = cv.First.NumeroInstalacion
                        End If
                        ClaveInstalacion = "Jalberen.COASVD"
                        idTema = cv.First.idTema
                        ' idTema points to an Enumeraciones row whose ValorAlfabetico1 holds the
                        ' theme name. Any failure is ignored and the current theme stays.
                        If idTema.HasValue Then
                            Try
                                If Not DXSplashScreen.IsActive Then
                                    DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                                End If
                                DXSplashScreen.SetState("Estableciendo Tema de la Aplicación...")
                                Dim tema = (From x As bdCOASVD.Enumeraciones In cn.Enumeraciones Where x.idEnumeracion = idTema).First.ValorAlfabetico1
                                ApplicationThemeHelper.ApplicationThemeName = tema
                            Catch
                            End Try

                        End If
                        ' Comprueba que el colegiado esté en la tabla de colegiados relacionados y sino lo pone.
                        CompruebaColegiado()

                        ' Obtiene la conexión con la bd local.
                        bdLocal = New BBDD
                        ' The local database uses the LocalDB instance. It is appended to
                        ' dcn.BasesDatos after the central entry added by AñadeBdSOLDEREL, so
                        ' index 0, which CompruebaColegiado uses, stays the central database.
                        bdLocal.DataBase = "LocalVD"
                        bdLocal.Password = ""
                        bdLocal.Usuario = ""
                        bdLocal.Tipo = tsl5.Enumeraciones.TipoBD.MDF
                        bdLocal.Servidor = "(localdb)\v11.0"

                        ' Points at the renamed file name, so the connection matches the file
                        ' after the move below.
                        bdLocal.Fichero = cap.RutaDatos & "LocalVD_ANT.mdf"

                        dcn.BasesDatos.Add(bdLocal)

                        ' Obtiene los certificados de colegiado.

                        If IO.File.Exists(cap.RutaDatos & "LocalVD.mdf") Then

                            Try

                                ' Renaming LocalVD.mdf means this import runs only once. On later
                                ' starts the original file no longer exists.
                                IO.File.Move(cap.RutaDatos & "LocalVD.mdf", cap.RutaDatos & "LocalVD_ANT.mdf")

                                Using cl = bdLocalVD.Utilidades.NuevaConexion(bdLocal)

                                    cl.Connection.Open()

                                    ' Each member in the local database becomes a child of the
                                    ' current member, unless already related or unknown to the
                                    ' central database. Changes are saved row by row.
                                    Dim colegiados As List(Of bdLocalVD.Colegiados) = cl.Colegiados.ToList

                                    For Each colg In colegiados

                                        If Not cn.colegiadosrelacionados.Any(Function(x) x.idColegiadoPadre = idColegiado AndAlso x.NIFColegiadoHijo = colg.NIF) AndAlso cn.Colegiados.Any(Function(x) x.NIF = colg.NIF) Then

                                            ' Lo inserta en la BBDD conectada del SOLDEREL.
                                            colRelacionado = New bdCOASVD.colegiadosrelacionados
                                            With colRelacionado
                                                .idColegiadoPadre = idColegiado
                                                .NIFColegiadoHijo = colg.NIF
                                                .idColegiadoHijo = colg.idColegiado
                                            End With
                                            cn.colegiadosrelacionados.AddObject(colRelacionado)

                                            cn.SaveChanges()
                                        End If

                                    Next

                                    'Colegiados relacionandos
                                    Dim certificados As List(Of bdLocalVD.Certificados) = cl.Certificados.Where(Function(x) x.TipoContenido.Contains("<COLEGIADO>")).ToList

                                    ' Only certificates not yet related to this member, and whose
                                    ' CIF belongs to a known member, are copied. The relation row
                                    ' is created when missing. The certificate then reaches the
                                    ' context through its link to cValidado, and its key container
                                    ' is written to disk.
                                    For Each cert In certificados
                                        If Not cn.certificadosrelacionados.Any(Function(x) x.colegiadosrelacionados.idColegiadoPadre = idColegiado AndAlso x.CERT_ID = cert.CERT_ID) AndAlso cn.Colegiados.Any(Function(x) x.NIF = cert.CIF) Then

                                            ' An active member (no FechaBaja) is preferred for the
                                            ' CIF.
                                            Dim colegiado = cn.Colegiados.FirstOrDefault(Function(x) x.NIF = cert.CIF AndAlso Not x.FechaBaja.HasValue)
                                            ' Si no lo ha encontrado cogemos el último que está dado de baja.
                                            If colegiado Is Nothing Then
                                                ' Reached only when every match has a FechaBaja, so
                                                ' descending order picks the most recently removed
                                                ' one.
                                                colegiado = cn.Colegiados.OrderByDescending(Function(x) x.FechaBaja).FirstOrDefault(Function(x) x.NIF = cert.CIF)
                                            End If
                                            If Not colegiado Is Nothing Then

                                                ' Comprueba si está ya la relación relacionada .
                                                Dim cValidado = cn.colegiadosrelacionados.FirstOrDefault(Function(x) x.idColegiadoPadre = idColegiado AndAlso x.NIFColegiadoHijo = cert.CIF)

                                                If cValidado Is Nothing Then
                                                    ' Sino lo ha validado lo valida, pero recuerda que estamso dentro de una instrucción while.

                                                    cValidado = New bdCOASVD.colegiadosrelacionados
                                                    With cValidado
                                                        .idColegiadoPadre = idColegiado
                                                        .NIFColegiadoHijo = cert.CIF
                                                        .idColegiadoHijo = colegiado.idColegiado
                                                    End With
                                                    cn.colegiadosrelacionados.AddObject(cValidado)
                                                    cn.SaveChanges()

                                                End If
                                                Dim cc As New bdCOASVD.certificadosrelacionados
                                                With cc
                                                    .colegiadosrelacionados = cValidado
                                                    .CERT_ID = cert.CERT_ID
                                                    .Apellidos = cert.Apellidos
                                                    .CausaRevocacion = cert.CausaRevocacion
                                                    .CERT_ID_Relacionado = cert.CERT_ID_Relacionado
                                                    .CIF = cert.CIF
                                                    .Codigo = cert.Codigo
                                                    .CodigoPersonal = cert.CodigoPersonal
                                                    .Contenedor = cert.ContenedorClaves
                                                    .FechaCaducidad = cert.FechaCaducidad
                                                    .FechaCreacion = cert.FechaCreacion
                                                    .FechaPeticionRevocacion = cert.FechaPeticionRevocacion
                                                    .FechaRevocacion = cert.FechaRevocacion
                                                    .FechaValidez = cert.FechaValidez
                                                    .Nombre = cert.Nombre
                                                    .Observaciones = cert.Observaciones
                                                    .Tipo = cert.Tipo
                                                    .TipoContenido = cert.TipoContenido
                                                    .Titulo = cert.Titulo
                                                End With
                                                ' For example, RutaDatos "D:\Datos\" with CIF "B123"
                                                ' and CERT_ID 7 gives "D:\Datos\CERTS\B123_7.bin".
                                                Dim pathCertificado As String = cap.RutaDatos & "CERTS\" & cert.CIF & "_" & cert.CERT_ID & ".bin"
                                                System.IO.File.WriteAllBytes(pathCertificado, cc.Contenedor) ' alamgarem el fihcero en la ruta de datos.

                                                cn.SaveChanges()

                                            End If

                                        End If

                                    Next

                                    If cl.Connection.State <> ConnectionState.Closed Then
                                        cl.Connection.Close()
                                    End If
                                End Using

                            Catch ex As Exception
                                ' On any import failure, the renamed file is moved again to
                                ' "LocalVD_ANT.mdf.IMPORTADO". bdLocal.Fichero still names the
                                ' _ANT path.
                                Debug.Write(ex.Message)
                                Try
                                    IO.File.Move(bdLocal.Fichero, bdLocal.Fichero & ".IMPORTADO")
                                Catch ex2 As Exception
                                    Debug.Write(ex2.Message)
                                End Try

                            End Try

                        End If

                        ' Leaves the outer login loop once a member has been found and set up.
                        Exit While
                    End If
                    If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                    ' No member matched. The outer loop runs again and shows a new login dialog.
                    DXMessageBox.Show("Colegiado no encontrado.", "Error")
                End While


                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            Catch ex As Exception
                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                ' Non-cancellation errors are logged with the user name prefixed by "sU:" and
                ' shown in full. Every error then ends the process.
                If Not PKICOAS.TSException.Es(ex, "PROCESO_CANCELADO.*") Then
                    Dim ex2 As New Exception("sU:" & sUsu & " " & ex.Message, ex)
                    Comun.ErrorNoControlado("dxwInicio", ex2)

                    DXMessageBox.Show(tsl5.Utilidades.ObtieneMensajeExcepcionCompleto(ex), "Error", MessageBoxButton.OK)
                End If

                Environment.Exit(0)
            Finally

                ' Aquí se quedan los ficheros sin borrar si ha dado un error.

                If DirectorioNuevo And DirectorioCreadoBorrar <> "" Then ' Borra el directorio si está vacio porque se ha quedado colgado por algún error.
                    ' Removes the suggested folder only if it was created here and holds no files.
                    ' Directory.Delete without recursion fails when subfolders exist, and that
                    ' failure is ignored.
                    If IO.Directory.GetFiles(DirectorioCreadoBorrar).Length = 0 Then
                        Try
                            IO.Directory.Delete(DirectorioCreadoBorrar)
                        Catch ex As Exception
                            ' Da igual que no lo borre no pasa nada porque es temporal.
                        End Try
                    End If
                End If

            End Try
        End If

    End Sub

#End Region

#Region " Base de Datos."

    ''' <summary>
    ''' Returns the data path stored for the current Windows user in the machine-wide configuration
    ''' XML. A value starting with "=" redirects to another user's entry. For example, user "u1"
    ''' with "=u2" and "u2" with "D:\Datos" yields "D:\Datos". At most 11 redirections are followed.
    ''' The result is "" when no row exists, a link leads nowhere, or the chain still ends in a
    ''' redirection.
    ''' </summary>
    Public Function LeeRutaDatos() As String

        Dim rutaDatos As String = ""

        'Leer ruta

        Dim rutaConfigGeneral = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\SOLDEREL Visado Digital\"
        Dim dsCFGGeneral = New DataSet
        'Aquí debemos comprobar si existe el fichero de configuración general, sino existe esta versión no soporta usar ruta de datos diferentes para diferentes usuarios
        Dim ConfigGeneral = rutaConfigGeneral & "\COASVD.config.xml"
        dsCFGGeneral.ReadXml(ConfigGeneral)
        ' Apostrophes are doubled because DataTable.Select uses quoted string literals in its
        ' filter syntax.
        Dim rowsRutaDatos As DataRow() = dsCFGGeneral.Tables("Configuracion").Select("NombreParametro='RutaDatos' AND Usuario='" & System.Environment.UserName.Replace("'", "''") & "'")
        If rowsRutaDatos.Length > 0 Then
            Dim i As Integer
            While rowsRutaDatos.Length > 0 AndAlso rowsRutaDatos(0)("Valor").ToString().StartsWith("=") AndAlso i <= 10
                i += 1
                rowsRutaDatos = dsCFGGeneral.Tables("Configuracion").Select("NombreParametro='RutaDatos' AND Usuario='" & rowsRutaDatos(0)("Valor").ToString.Substring(1).Replace("'", "''") & "'")
            End While
            If rowsRutaDatos.Length > 0 AndAlso Not rowsRutaDatos(0)("Valor").ToString().StartsWith("=") Then rutaDatos = rowsRutaDatos(0)("Valor")
        End If

        Return rutaDatos

    End Function

    ''' <summary>
    ''' Ensures the current member is related to itself, with parent and child both idColegiado. It
    ''' is inserted only when that row does not exist yet.
    ''' </summary>
    Private Sub CompruebaColegiado()

        Dim cn = bdCOASVD.Utilidades.NuevaConexion(Comun.dcn.BasesDatos(0), False)

        ' Debemos apuntar si está dado de alta como relacionado. 
        If Not cn.colegiadosrelacionados.Any(Function(x) x.idColegiadoPadre = Comun.idColegiado AndAlso x.idColegiadoHijo = Comun.idColegiado) Then
            Dim colrel As New bdCOASVD.colegiadosrelacionados
            colrel.NIFColegiadoHijo = Comun.NIFColegiado
            colrel.idColegiadoHijo = Comun.idColegiado
            colrel.idColegiadoPadre = Comun.idColegiado
            cn.AddTocolegiadosrelacionados(colrel)
            cn.SaveChanges()
        End If

    End Sub

    ''' <summary>
    ''' Creates the central database settings object and shares the same instance between
    ''' bdCOASVD.Utilidades.bdSOLDEREL and dcn.BasesDatos. It must run before EstableceBdSOLDEREL,
    ''' and each call adds another entry to the list.
    ''' </summary>
    Private Sub AñadeBdSOLDEREL()

        bdCOASVD.Utilidades.bdSOLDEREL = New BBDD
        dcn.BasesDatos.Add(bdCOASVD.Utilidades.bdSOLDEREL)

    End Sub

    ''' <summary>
    ''' IncludeFields lets the serializer fill public fields as well as properties. The values are
    ''' copied into the existing shared object rather than replacing it, so the entry already in
    ''' dcn.BasesDatos sees them too.
    ''' </summary>
    Private Sub EstableceBdSOLDEREL(ByVal sbd As String)

        Dim options As New System.Text.Json.JsonSerializerOptions With {
            .IncludeFields = True
        }
        Dim bbdd As BBDD = System.Text.Json.JsonSerializer.Deserialize(Of BBDD)(sbd, options)

        bdCOASVD.Utilidades.bdSOLDEREL.Usuario = bbdd.Usuario
        bdCOASVD.Utilidades.bdSOLDEREL.Servidor = bbdd.Servidor
        bdCOASVD.Utilidades.bdSOLDEREL.Puerto = bbdd.Puerto
        bdCOASVD.Utilidades.bdSOLDEREL.Password = bbdd.Password
        bdCOASVD.Utilidades.bdSOLDEREL.Tipo = bbdd.Tipo
        bdCOASVD.Utilidades.bdSOLDEREL.DataBase = bbdd.DataBase

    End Sub

#End Region

#Region "Temporizador"

    ''' <summary>
    ''' Timer ticks run on a thread-pool thread. The first call, made directly from
    ''' CargaConfiguracionAplicacion, runs on the UI thread. TareasTemporizador handles its own
    ''' exceptions.
    ''' </summary>
    Private Async Sub Temporizador_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles Temporizador.Elapsed

        Await TareasTemporizador()

    End Sub

#End Region

End Class
