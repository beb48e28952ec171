' Stand-in for the college database's data model bdCOASVD: its context COASVDEntities, its Utilidades module and its state codes; the database is kept in memory by the ObjectContext stand-in.
Imports System.Data.Objects
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports tsl5.Datos

Namespace bdCOASVD

    Public Class COASVDEntities
        Inherits ObjectContext

        ''' <summary>A context on the model's default connection.</summary>
        Public Sub New()
            Me.New("name=COASVDEntities")
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
            ' Deleting a row deletes the rows that hang from it, as the database's foreign keys do.
            Cascada("Trabajos", "Documentos", "idTrabajo")
            For Each hija In {"ArqInter", "Propiedades", "Colaboradores", "FicherosColegiados", "FicherosColegio"}
                Cascada("Documentos", hija, "idDocumento")
            Next
            Cascada("FicherosColegiados", "Firmantes", "idFicheroColegiado")
            Cascada("FicherosColegiados", "FicherosColegiadosSolicitados", "idFicheroColegiado")
            Cascada("FicherosColegio", "FicherosColegioSolicitados", "idFicheroColegio")
            Cascada("colegiadosrelacionados", "certificadosrelacionados", "idRelacion")
        End Sub

        Public ReadOnly Property ArqInter As ObjectSet(Of ArqInter) = CreateObjectSet(Of ArqInter)("ArqInter", "idArqInter")
        Public ReadOnly Property CertificadosPublicos As ObjectSet(Of CertificadosPublicos) = CreateObjectSet(Of CertificadosPublicos)("CertificadosPublicos", "CERT_ID")
        Public ReadOnly Property certificadosrelacionados As ObjectSet(Of certificadosrelacionados) = CreateObjectSet(Of certificadosrelacionados)("certificadosrelacionados", "idCertificadoRelacionado")
        Public ReadOnly Property CodigosPostales As ObjectSet(Of CodigosPostales) = CreateObjectSet(Of CodigosPostales)("CodigosPostales", "idCodigoPostal")
        Public ReadOnly Property Colaboradores As ObjectSet(Of Colaboradores) = CreateObjectSet(Of Colaboradores)("Colaboradores", "idColaborador")
        Public ReadOnly Property Colegiados As ObjectSet(Of Colegiados) = CreateObjectSet(Of Colegiados)("Colegiados", "idColegiado")
        Public ReadOnly Property colegiadosrelacionados As ObjectSet(Of colegiadosrelacionados) = CreateObjectSet(Of colegiadosrelacionados)("colegiadosrelacionados", "idRelacion")
        Public ReadOnly Property CRL As ObjectSet(Of CRL) = CreateObjectSet(Of CRL)("CRL", "idCRL")
        Public ReadOnly Property Documentos As ObjectSet(Of Documentos) = CreateObjectSet(Of Documentos)("Documentos", "idDocumento")
        Public ReadOnly Property Entidades As ObjectSet(Of Entidades) = CreateObjectSet(Of Entidades)("Entidades", "idEntidad")
        Public ReadOnly Property Enumeraciones As ObjectSet(Of Enumeraciones) = CreateObjectSet(Of Enumeraciones)("Enumeraciones", "idEnumeracion")
        Public ReadOnly Property Estados As ObjectSet(Of Estados) = CreateObjectSet(Of Estados)("Estados", "idEstado")
        Public ReadOnly Property EstructuraDocumentoBase As ObjectSet(Of EstructuraDocumentoBase) = CreateObjectSet(Of EstructuraDocumentoBase)("EstructuraDocumentoBase", "idEstructura")
        Public ReadOnly Property Fases As ObjectSet(Of Fases) = CreateObjectSet(Of Fases)("Fases", "CodigoFase")
        Public ReadOnly Property Ficheros As ObjectSet(Of Ficheros) = CreateObjectSet(Of Ficheros)("Ficheros", "idFichero")
        Public ReadOnly Property FicherosColegiados As ObjectSet(Of FicherosColegiados) = CreateObjectSet(Of FicherosColegiados)("FicherosColegiados", "idFicheroColegiado")
        Public ReadOnly Property FicherosColegiadosSolicitados As ObjectSet(Of FicherosColegiadosSolicitados) = CreateObjectSet(Of FicherosColegiadosSolicitados)("FicherosColegiadosSolicitados", "idFicheroColegiadoSolicitado")
        Public ReadOnly Property FicherosColegio As ObjectSet(Of FicherosColegio) = CreateObjectSet(Of FicherosColegio)("FicherosColegio", "idFicheroColegio")
        Public ReadOnly Property FicherosColegioSolicitados As ObjectSet(Of FicherosColegioSolicitados) = CreateObjectSet(Of FicherosColegioSolicitados)("FicherosColegioSolicitados", "idFicheroSolicitado")
        Public ReadOnly Property ficherosconfiguracion As ObjectSet(Of ficherosconfiguracion) = CreateObjectSet(Of ficherosconfiguracion)("ficherosconfiguracion", "idFicheroConfiguracion")
        Public ReadOnly Property Firmantes As ObjectSet(Of Firmantes) = CreateObjectSet(Of Firmantes)("Firmantes", "idFirmante")
        Public ReadOnly Property GruposEnumeraciones As ObjectSet(Of GruposEnumeraciones) = CreateObjectSet(Of GruposEnumeraciones)("GruposEnumeraciones", "idGrupoEnumeracion")
        Public ReadOnly Property GruposTrabajo As ObjectSet(Of GruposTrabajo) = CreateObjectSet(Of GruposTrabajo)("GruposTrabajo", "idGrupoTrabajo")
        Public ReadOnly Property Municipios As ObjectSet(Of Municipios) = CreateObjectSet(Of Municipios)("Municipios", "CodigoMunicipio")
        Public ReadOnly Property Propiedades As ObjectSet(Of Propiedades) = CreateObjectSet(Of Propiedades)("Propiedades", "idPropiedad")
        Public ReadOnly Property Provincias As ObjectSet(Of Provincias) = CreateObjectSet(Of Provincias)("Provincias", "CodigoProvincia")
        Public ReadOnly Property Sesiones As ObjectSet(Of Sesiones) = CreateObjectSet(Of Sesiones)("Sesiones", "idSesion")
        Public ReadOnly Property Sociedades As ObjectSet(Of Sociedades) = CreateObjectSet(Of Sociedades)("Sociedades", "idSociedad")
        Public ReadOnly Property TiposDocumentos As ObjectSet(Of TiposDocumentos) = CreateObjectSet(Of TiposDocumentos)("TiposDocumentos", "idTipoDocumento")
        Public ReadOnly Property Trabajos As ObjectSet(Of Trabajos) = CreateObjectSet(Of Trabajos)("Trabajos", "idTrabajo")

        Public Sub AddTocolegiadosrelacionados(colegiadosrelacionados As colegiadosrelacionados)
            AddObject("colegiadosrelacionados", colegiadosrelacionados)
        End Sub

        Public Sub AddToFicheros(ficheros As Ficheros)
            AddObject("Ficheros", ficheros)
        End Sub

        ''' <summary>The document types of the college's database (Utilidades.bdSOLDEREL), as stored now.</summary>
        Public Shared ReadOnly Property ListaTiposDocumentos As List(Of TiposDocumentos)
            Get
                Return Utilidades.NuevaConexion(Utilidades.bdSOLDEREL).TiposDocumentos.ToList
            End Get
        End Property
    End Class

    Public Module Utilidades

        ''' <summary>The college's database, set at the start from the configuration.</summary>
        Public bdSOLDEREL As BBDD

        ''' <summary>The row of Sesiones of this run of the program (0 until it is written).</summary>
        Public idSesion As Integer

        ''' <summary>A new context on the database that BaseDatos describes (Nothing: the model's default connection); AbrirConexion leaves its connection open.</summary>
        Public Function NuevaConexion(BaseDatos As BBDD, Optional AbrirConexion As Boolean = False) As COASVDEntities
            Dim bd As COASVDEntities
            If BaseDatos Is Nothing Then
                bd = New COASVDEntities
            Else
                Dim cs As New SqlConnectionStringBuilder With {.DataSource = BaseDatos.Servidor & If(BaseDatos.Puerto > 0, "," & BaseDatos.Puerto, ""),
                    .InitialCatalog = If(BaseDatos.DataBase, "")}
                If BaseDatos.Tipo = tsl5.Enumeraciones.TipoBD.MDF AndAlso Not String.IsNullOrEmpty(BaseDatos.Fichero) Then cs.AttachDBFilename = BaseDatos.Fichero
                If String.IsNullOrEmpty(BaseDatos.Usuario) Then
                    cs.IntegratedSecurity = True
                Else
                    cs.UserID = BaseDatos.Usuario
                    cs.Password = If(BaseDatos.Password, "")
                End If
                bd = New COASVDEntities(cs.ConnectionString)
            End If
            If AbrirConexion Then bd.Connection.Open()
            Return bd
        End Function

        ''' <summary>A new context on the college's database (DeSOLDEREL) or on BaseDatos.</summary>
        Public Function NuevaConexion(DeSOLDEREL As Boolean, AbrirConexion As Boolean, BaseDatos As BBDD) As COASVDEntities
            Return NuevaConexion(If(DeSOLDEREL, bdSOLDEREL, BaseDatos), AbrirConexion)
        End Function

        ''' <summary>The database server's clock, read through the context; without a context, this machine's clock.</summary>
        <Extension>
        Public Function AhoraSqlServer(bd As ObjectContext) As Date
            If bd Is Nothing Then Return Date.Now
            Return bd.ExecuteStoreQuery(Of Date)("SELECT GETDATE()").First
        End Function

    End Module

    ''' <summary>
    ''' State codes. Where the program names one state in two ways, both names carry the same value.
    ''' EstadosDocumento(s) are Documentos.idEstado; EstadosFicheros(Colegiados) are FicherosColegiados.idEstado.
    ''' </summary>
    Partial Public Class Estados

        ''' <summary>Progress of a file in the send list (FicheroEnvio.Estado).</summary>
        Public Enum EstadoEnvio
            Pendiente = 0
            EnCurso = 1
            Obsoleto = 2
            Enviando = 3
            SoloGenerado = 3
            EnvEnProceso = 3
            Firmado = 4
            FirmadoLocalmente = 4
            Encriptado = 5
            Subido = 5
            Completado = 6
            Finalizado = 6
            EnvFinalizado = 6
            ConError = 7
            [Error] = 7
            EnvReintener = 7
            Confirmacion_Pendiente = 8
        End Enum

        Public Enum EstadosDocumento
            Firmado = 4
            DocumentoEnEnvio = 5
            ComunicadoColegio = 6
            Aprobado = 7
            TratadoColegio = 8
            ConformeSinLegalizacion = 9
            Rechazado = 10
            ConformeLegalizado = 12
            DocumentoEnviado = 13
        End Enum

        Public Enum EstadosDocumentos
            NuevoEnvio = EstadosDocumento.ComunicadoColegio
        End Enum

        Public Enum EstadosFicheros
            Enviado = 52
            Aprobado = 60
            ComunicadoColegio = 61
        End Enum

        Public Enum EstadosFicherosColegiados
            PendienteEnvio = EstadosFicheros.Aprobado
            RegistroCancelado = 63
        End Enum

    End Class

    ''' <summary>A work in which a member takes part, as the list of works shows it; edits are kept apart (_..._Mod) until the list is saved.</summary>
    Public Class Trabajos1Aqr
        Public Property idTrabajo As Integer
        Public Property NTL As String
        Public Property NumeroExpediente As String
        Public Property ClaseTrabajo As String
        Private _DescripcionTrabajo As String
        Private _OcultarEnTrabajosRecientes As Boolean
        Public _DescripcionTrabajo_Mod As String
        Public _bDescripcionTrabajo_Mod As Boolean?
        Public _OcultarEnTrabajosRecientes_Mod As Boolean?

        Public Property DescripcionTrabajo As String
            Get
                Return _DescripcionTrabajo
            End Get
            Set(value As String)
                _DescripcionTrabajo = value
                _DescripcionTrabajo_Mod = value
                _bDescripcionTrabajo_Mod = True
            End Set
        End Property

        Public Property OcultarEnTrabajosRecientes As Boolean
            Get
                Return _OcultarEnTrabajosRecientes
            End Get
            Set(value As Boolean)
                _OcultarEnTrabajosRecientes = value
                _OcultarEnTrabajosRecientes_Mod = value
            End Set
        End Property

        ''' <summary>
        ''' The member's works (he created them, or takes part in one of their documents) of the kind TIPTRA.VISADO
        ''' (Visado) or TIPTRA.REGISTRO; Recientes leaves out the ones he hid. Newest first.
        ''' </summary>
        Public Shared Function ObtieneTrabajos1Arq(bd As COASVDEntities, Visado As Boolean, idColegiado As Integer, Recientes As Boolean) As List(Of Trabajos1Aqr)
            Dim tipo = If(Visado, "TIPTRA.VISADO", "TIPTRA.REGISTRO")
            Dim suyos = bd.ArqInter.Where(Function(a) a.idColegiado = idColegiado).Select(Function(a) a.Documentos.idTrabajo).ToList
            Return bd.Trabajos.Where(Function(t) (t.idColegiadoCreador.GetValueOrDefault = idColegiado OrElse suyos.Contains(t.idTrabajo)) AndAlso
                                         t.Enumeraciones IsNot Nothing AndAlso t.Enumeraciones.Codigo = tipo AndAlso
                                         Not (Recientes AndAlso t.OcultarEnTrabajosRecientes)).
                OrderByDescending(Function(t) t.idTrabajo).ToList.
                Select(Function(t) New Trabajos1Aqr With {.idTrabajo = t.idTrabajo, .NTL = t.NTL, .NumeroExpediente = t.NumeroExpediente,
                                                          ._DescripcionTrabajo = t.DescripcionTrabajo, .ClaseTrabajo = t.ClaseTrabajo,
                                                          ._OcultarEnTrabajosRecientes = t.OcultarEnTrabajosRecientes}).ToList
        End Function
    End Class

End Namespace
