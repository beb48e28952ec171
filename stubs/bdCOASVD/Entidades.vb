' Stand-in for the college database's data model bdCOASVD: its entity classes, with only the columns and navigation properties that the program uses; each navigation property resolves through its foreign key, as the database does.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Objects.DataClasses

Namespace bdCOASVD

    Public Class Documentos
        Inherits EntityObject
        Public Property idDocumento As Integer
        Public Property idTrabajo As Integer
        Public Property idTipoDocumento As Integer?
        Public Property idEstado As Integer?
        Public Property idOtrasFases As Integer?
        Public Property idTipoDocumentoSOLDEREL As Integer?
        Public Property NRL As String
        Public Property NumeroExpedienteDocumento As String
        Public Property CodigoVerificacionSeguro As String
        Public Property DescripcionTipoDocumento As String
        Public Property DescripcionFaseUnica As String
        Public Property FechaCreacion As Date?
        Public Property FechaVisado As Date?
        Public Property FechaVisadoPapel As Date?
        Public Property Documento As Byte()
        Public Property DocumentoExterno As String
        Public Property DocumentoExternoAdjunto As String
        Public Property DocumentoGeneradoExternamente As Boolean
        Public Property DocumentoGeneradoExternamenteAdjunto As Boolean?
        Public Property FicheroEscaneado As String
        Public Property Estructura As String
        Public Property ImporteGastos As Double
        Public Property ImportePagoAnticipado As Double
        Public Property ReferenciaPagoAnticipado As String
        Public Property ReferenciaPagoAnticipadoAsignada As String
        Public Property UltimoEnvio As Integer
        Public Property VisadoUrgente As Boolean?
        Public Property AutorizacionDescargaOrganismos As Boolean?
        Public Property Intercolegial As Boolean
        Public Property CosteArquitecto As Integer
        Public Property CostePromotor As Integer
        Public Property NombreProyectistaYODirector As String
        Public Property TitulacionProyectistaYODirector As String
        Public Property DescripcionTrabajoProyectistaYODirector As String

        Public Property Trabajos As Trabajos
            Get
                Return Referencia(Of Trabajos)("idTrabajo")
            End Get
            Set(value As Trabajos)
                FijaReferencia("idTrabajo", value)
            End Set
        End Property

        Public Property TiposDocumentos As TiposDocumentos
            Get
                Return Referencia(Of TiposDocumentos)("idTipoDocumento")
            End Get
            Set(value As TiposDocumentos)
                FijaReferencia("idTipoDocumento", value)
            End Set
        End Property

        ''' <summary>The document's state.</summary>
        Public ReadOnly Property Estados As Estados
            Get
                Return Referencia(Of Estados)("idEstado")
            End Get
        End Property

        ''' <summary>The enumeration of the "other phases" chosen for the document.</summary>
        Public ReadOnly Property Enumeraciones As Enumeraciones
            Get
                Return Referencia(Of Enumeraciones)("idOtrasFases")
            End Get
        End Property

        Public ReadOnly Property ArqInter As EntityCollection(Of ArqInter)
            Get
                Return Coleccion(Of ArqInter)("idDocumento")
            End Get
        End Property

        Public ReadOnly Property Propiedades As EntityCollection(Of Propiedades)
            Get
                Return Coleccion(Of Propiedades)("idDocumento")
            End Get
        End Property

        Public ReadOnly Property Colaboradores As EntityCollection(Of Colaboradores)
            Get
                Return Coleccion(Of Colaboradores)("idDocumento")
            End Get
        End Property

        Public ReadOnly Property FicherosColegiados As EntityCollection(Of FicherosColegiados)
            Get
                Return Coleccion(Of FicherosColegiados)("idDocumento")
            End Get
        End Property

        Public ReadOnly Property FicherosColegio As EntityCollection(Of FicherosColegio)
            Get
                Return Coleccion(Of FicherosColegio)("idDocumento")
            End Get
        End Property

        ''' <summary>The description may be typed in only for the types that ask for it.</summary>
        <NotMapped>
        Public ReadOnly Property DescripcionTipoDocumentoModificable As Boolean
            Get
                Return TiposDocumentos IsNot Nothing AndAlso TiposDocumentos.PedirDescripcion
            End Get
        End Property

        ''' <summary>The type's description followed by the one typed in, when the type asks for it.</summary>
        <NotMapped>
        Public ReadOnly Property DescripcionTipoDocumentoExtendida As String
            Get
                If TiposDocumentos Is Nothing Then Return DescripcionTipoDocumento
                If DescripcionTipoDocumentoModificable AndAlso Not String.IsNullOrEmpty(DescripcionTipoDocumento) Then Return TiposDocumentos.Descripcion & " - " & DescripcionTipoDocumento
                Return TiposDocumentos.Descripcion
            End Get
        End Property

        ''' <summary>Where the type fixes the description, the document takes it from the type.</summary>
        Public Sub ActualizaDescripcionTipoDocumentoTmp()
            If TiposDocumentos IsNot Nothing AndAlso Not DescripcionTipoDocumentoModificable Then DescripcionTipoDocumento = TiposDocumentos.Descripcion
        End Sub

        Private _FicherosDelDocumento As List(Of FicheroDocumento)

        ''' <summary>The document's breakdown into files: the one set, or else the one stored in Estructura.</summary>
        <NotMapped>
        Public Property FicherosDelDocumento As List(Of FicheroDocumento)
            Get
                If _FicherosDelDocumento Is Nothing AndAlso Not String.IsNullOrEmpty(Estructura) Then
                    _FicherosDelDocumento = CType(tsl5.Utilidades.deserializar(Estructura, GetType(List(Of FicheroDocumento))), List(Of FicheroDocumento))
                End If
                Return _FicherosDelDocumento
            End Get
            Set(value As List(Of FicheroDocumento))
                _FicherosDelDocumento = value
            End Set
        End Property

        ''' <summary>The context the document was read through or added to.</summary>
        Public Function ObtieneContexto() As COASVDEntities
            Return CType(Contexto, COASVDEntities)
        End Function
    End Class

    ''' <summary>One slot of a document's breakdown (stored serialised in Documentos.Estructura).</summary>
    Public Class FicheroDocumento
        Public Property Apartado As String
        Public Property Descripcion As String
        Public Property Obligatorio As Boolean?
        Public Property idEstructura As Integer?
        Public Property RequiereFirmaPropiedades As Boolean?
        Public Property NombreFichero As String

        Public ReadOnly Property ObligatorioBoolean As Boolean
            Get
                Return Obligatorio.GetValueOrDefault
            End Get
        End Property
    End Class

    ''' <summary>The document's data that goes into the signed package, as XML.</summary>
    Public Class DocumentoSerializable
        Public idDocumento As Integer
        Public NRL As String
        Public TipoDocumento As String
        Public Trabajo As String
        Public Ficheros As List(Of FicheroDocumento)

        Public Sub New()
        End Sub

        Public Sub New(Documento As Documentos)
            idDocumento = Documento.idDocumento
            NRL = Documento.NRL
            TipoDocumento = Documento.DescripcionTipoDocumentoExtendida
            If Documento.Trabajos IsNot Nothing Then Trabajo = Documento.Trabajos.DescripcionTrabajo
            Ficheros = Documento.FicherosDelDocumento
        End Sub
    End Class

    Public Class Trabajos
        Inherits EntityObject
        Public Property idTrabajo As Integer
        Public Property NTL As String
        Public Property DescripcionTrabajo As String
        Public Property DescripcionFases As String
        Public Property ClaseTrabajo As String
        Public Property idTipoActuacion As Integer?
        Public Property idGrupoTrabajo As Integer?
        Public Property idTipoDomicilio As Integer?
        Public Property Calle As String
        Public Property Numero As String
        Public Property Domicilio As String
        Public Property CodigoPostal As String
        Public Property CodigoMunicipio As String
        ' The names of the work's municipality and its province, which the database gives from CodigoMunicipio; what is written to them is not kept.
        <NotMapped> Public Property NombrePoblacion As String
            Get
                Return Municipios?.Nombre
            End Get
            Set(value As String)
            End Set
        End Property
        <NotMapped> Public Property NombreProvincia As String
            Get
                Return Municipios?.Provincias?.Nombre
            End Get
            Set(value As String)
            End Set
        End Property
        Public Property NumeroExpediente As String
        Public Property ReferenciaCatastral As String
        Public Property EntidadConvocante As String
        Public Property FechaCreacion As Date?
        Public Property FechaAprobacion As Date?
        Public Property ServicioInterterritorial As Boolean
        Public Property OcultarEnTrabajosRecientes As Boolean
        Public Property AprobacionAdministrativa As Boolean?
        Public Property TramitacionAdministrativa As Boolean?
        Public Property idPresentadoPara As Integer?
        Public Property idTipoAprobacion As Integer?
        Public Property idAcuerdoDe As Integer?
        Public Property idColegiadoCreador As Integer?

        ''' <summary>The kind of work (TIPTRA.*).</summary>
        Public Property Enumeraciones As Enumeraciones
            Get
                Return Referencia(Of Enumeraciones)("idTipoActuacion")
            End Get
            Set(value As Enumeraciones)
                FijaReferencia("idTipoActuacion", value)
            End Set
        End Property

        ''' <summary>The kind of address (street, square...).</summary>
        Public ReadOnly Property Enumeraciones3 As Enumeraciones
            Get
                Return Referencia(Of Enumeraciones)("idTipoDomicilio")
            End Get
        End Property

        Public ReadOnly Property GruposTrabajo As GruposTrabajo
            Get
                Return Referencia(Of GruposTrabajo)("idGrupoTrabajo")
            End Get
        End Property

        Public Property Municipios As Municipios
            Get
                Return Referencia(Of Municipios)("CodigoMunicipio")
            End Get
            Set(value As Municipios)
                FijaReferencia("CodigoMunicipio", value)
            End Set
        End Property

        Public ReadOnly Property Documentos As EntityCollection(Of Documentos)
            Get
                Return Coleccion(Of Documentos)("idTrabajo")
            End Get
        End Property
    End Class

    ''' <summary>An architect who takes part in a document, with his shares per phase.</summary>
    Public Class ArqInter
        Inherits EntityObject
        Public Property idArqInter As Integer
        Public Property idDocumento As Integer
        Public Property idColegiado As Integer
        Public Property idSdad As Integer?
        Public Property idSociedad As Integer?
        Public Property idTipoIntervencion As Integer?
        Public Property TipoIntervencionHP As String
        Public Property PorcentajeIntervencion As String
        Public Property PorcentajeCOOSS As Double
        Public Property PorcentajeDIREEJEC As Double
        Public Property PorcentajeDIREOBRA As Double
        Public Property PorcentajeESSEBSS As Double
        Public Property PorcentajeFUNICA As Double
        Public Property PorcentajePBASICO As Double
        Public Property PorcentajePEJECUCION As Double
        Public Property PorcentajePROYECTO As Double
        ' The design firm as the screens show and type it; the row keeps only idSdad, so a row read starts from its firm.
        <NotMapped> Public Property NIFSdadTmp As String
        <NotMapped> Public Property RazonSocialSdadTmp As String

        Protected Friend Overrides Sub AlLeer()
            NIFSdadTmp = Sociedades?.NIF
            RazonSocialSdadTmp = Sociedades?.RazonSocial
        End Sub

        Public Property Documentos As Documentos
            Get
                Return Referencia(Of Documentos)("idDocumento")
            End Get
            Set(value As Documentos)
                FijaReferencia("idDocumento", value)
            End Set
        End Property

        Public ReadOnly Property Colegiados As Colegiados
            Get
                Return Referencia(Of Colegiados)("idColegiado")
            End Get
        End Property

        ''' <summary>The design firm the architect works for.</summary>
        Public ReadOnly Property Sociedades As Sociedades
            Get
                Return Referencia(Of Sociedades)("idSdad")
            End Get
        End Property

        Public ReadOnly Property Entidades As Entidades
            Get
                Return Referencia(Of Entidades)("idSociedad")
            End Get
        End Property

        ''' <summary>The kind of intervention (TI.*).</summary>
        Public ReadOnly Property Enumeraciones As Enumeraciones
            Get
                Return Referencia(Of Enumeraciones)("idTipoIntervencion")
            End Get
        End Property
    End Class

    ''' <summary>A developer (promotor) of a document and its share.</summary>
    Public Class Propiedades
        Inherits EntityObject
        Public Property idPropiedad As Integer
        Public Property idDocumento As Integer
        Public Property idEntidad As Integer
        Public Property Participacion As Double

        Public Property Documentos As Documentos
            Get
                Return Referencia(Of Documentos)("idDocumento")
            End Get
            Set(value As Documentos)
                FijaReferencia("idDocumento", value)
            End Set
        End Property

        Public ReadOnly Property Entidades As Entidades
            Get
                Return Referencia(Of Entidades)("idEntidad")
            End Get
        End Property
    End Class

    Public Class Colaboradores
        Inherits EntityObject
        Public Property idColaborador As Integer
        Public Property idDocumento As Integer
        Public Property idEntidad As Integer
        Public Property DescripcionTrabajo As String

        Public Property Documentos As Documentos
            Get
                Return Referencia(Of Documentos)("idDocumento")
            End Get
            Set(value As Documentos)
                FijaReferencia("idDocumento", value)
            End Set
        End Property

        Public ReadOnly Property Entidades As Entidades
            Get
                Return Referencia(Of Entidades)("idEntidad")
            End Get
        End Property
    End Class

    ''' <summary>Developers, collaborators and design firms that a member registers.</summary>
    Public Class Entidades
        Inherits EntityObject
        Public Property idEntidad As Integer
        Public Property CIF As String
        Public Property RazonSocial As String
        Public Property idColegiadoAlta As Integer?
        Public Property EsPromotor As Boolean
        Public Property EsProyectista As Boolean
        Public Property EsColaborador As Boolean
        Public Property idTipoDomicilio As Integer?
        Public Property Domicilio As String
        Public Property Poblacion As String
        Public Property Provincia As String
        Public Property CodigoPostal As String
        Public Property Telefono1 As String
        Public Property Email As String
        Public Property Representante As String
        Public Property CIFRepresentante As String
        Public Property RepresentanteComo As String
        Public Property Titulacion As String

        ''' <summary>The kind of address.</summary>
        Public ReadOnly Property Enumeraciones1 As Enumeraciones
            Get
                Return Referencia(Of Enumeraciones)("idTipoDomicilio")
            End Get
        End Property

        Public ReadOnly Property Propiedades As EntityCollection(Of Propiedades)
            Get
                Return Coleccion(Of Propiedades)("idEntidad")
            End Get
        End Property

        Public ReadOnly Property Colaboradores As EntityCollection(Of Colaboradores)
            Get
                Return Coleccion(Of Colaboradores)("idEntidad")
            End Get
        End Property
    End Class

    Public Class Colegiados
        Inherits EntityObject
        Public Property idColegiado As Integer
        Public Property NIF As String
        Public Property Nombre As String
        Public Property Apellidos As String
        Public Property RazonSocial As String
        Public Property NumeroColegiado As String
        Public Property NumeroInstalacion As String
        Public Property ContadorTrabajos As Integer?
        Public Property idTema As Integer?
        Public Property idColegioResidencia As Integer?
        Public Property FechaBaja As Date?

        Public ReadOnly Property NombreCompleto As String
            Get
                Return (Nombre & " " & Apellidos).Trim
            End Get
        End Property

        Public ReadOnly Property ColegioResidencia As Enumeraciones
            Get
                Return Referencia(Of Enumeraciones)("idColegioResidencia")
            End Get
        End Property
    End Class

    ''' <summary>A design firm (sociedad proyectista).</summary>
    Public Class Sociedades
        Inherits EntityObject
        Public Property idSociedad As Integer
        Public Property NIF As String
        Public Property RazonSocial As String
        Public Property NumeroRegistro As String
        Public Property idColegio As Integer?

        ''' <summary>The college the firm is registered in.</summary>
        Public ReadOnly Property Enumeraciones1 As Enumeraciones
            Get
                Return Referencia(Of Enumeraciones)("idColegio")
            End Get
        End Property
    End Class

    ''' <summary>Coded values of the database, in groups (GruposEnumeraciones.Grupo).</summary>
    Public Class Enumeraciones
        Inherits EntityObject
        Public Property idEnumeracion As Integer
        Public Property idGrupoEnumeracion As Integer?
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property ValorAlfabetico1 As String
        Public Property ValorAlfabeticoLargo As String
        Public Property ValorNumerico1 As Double?
        Public Property Fecha1 As Date?
        Public Property Orden As Integer?

        Public ReadOnly Property GruposEnumeraciones As GruposEnumeraciones
            Get
                Return Referencia(Of GruposEnumeraciones)("idGrupoEnumeracion")
            End Get
        End Property
    End Class

    Public Class GruposEnumeraciones
        Inherits EntityObject
        Public Property idGrupoEnumeracion As Integer
        Public Property Grupo As String
    End Class

    ''' <summary>A document state (Documentos.idEstado), and the state codes the program names.</summary>
    Partial Public Class Estados
        Inherits EntityObject
        Public Property idEstado As Integer
        Public Property Descripcion As String
    End Class

    Public Class TiposDocumentos
        Inherits EntityObject

        ''' <summary>Values of Clase. Where the program names one class in two ways, both names carry the same value.</summary>
        Public Enum ClaseTipoDocumentoEnum
            ProyectoBasico = 1
            ProyectoDeEjecucion = 2
            EstudioDeSeguridadYSalud = 3
            ComunicacionEncargo = 4
            Visado = 4
            SolicitudRegistro = 5
            Registro = 5
            CFO = 6
            CertificadoEConOk = 6
            DocumentoCFO = 6
            ALEGACIÓN = 6
            DevolucionCFO = 7
            CertificadoEConObservaciones = 7
            DocumentoCFO_P = 7
            RECURSO = 7
            DocumentoDesglosado = 10
        End Enum

        Public Property idTipoDocumento As Integer
        Public Property idGrupoTrabajo As Integer?
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property Clase As Integer
        Public Property PedirDescripcion As Boolean
        Public Property Importe As Double?
        Public Property TipoImporte As String
        Public Property PorcentajeSubvencionSucesivos As Double?
        Public Property FaseCOOSS As Boolean
        Public Property FaseDIREEJEC As Boolean
        Public Property FaseDIREOBRA As Boolean
        Public Property FaseESSEBSS As Boolean
        Public Property FaseFUNICA As Boolean
        Public Property FasePBASICO As Boolean
        Public Property FasePEJECUCION As Boolean
        Public Property FasePROYECTO As Boolean

        Public ReadOnly Property GruposTrabajo As GruposTrabajo
            Get
                Return Referencia(Of GruposTrabajo)("idGrupoTrabajo")
            End Get
        End Property

        Public ReadOnly Property EstructuraDocumentoBase As EntityCollection(Of EstructuraDocumentoBase)
            Get
                Return Coleccion(Of EstructuraDocumentoBase)("idTipoDocumento")
            End Get
        End Property
    End Class

    ''' <summary>A section of the breakdown that a document type asks for.</summary>
    Public Class EstructuraDocumentoBase
        Inherits EntityObject
        Public Property idEstructura As Integer
        Public Property idTipoDocumento As Integer
        Public Property idPadre As Integer?
        Public Property Apartado As String
        Public Property Descripcion As String
        Public Property Obligatorio As Boolean?
        Public Property RequiereFirmaPropiedades As Boolean?
    End Class

    Public Class GruposTrabajo
        Inherits EntityObject
        Public Property idGrupoTrabajo As Integer
        Public Property idTipoActuacion As Integer?
        Public Property Codigo As String
        Public Property Descripcion As String
    End Class

    ''' <summary>A phase of a work; GruposPermitidos lists the codes of the work groups it applies to.</summary>
    Public Class Fases
        Inherits EntityObject
        Public Property CodigoFase As String
        Public Property GruposPermitidos As String
        Public Property Orden As Integer
        Public Property DescripcionAbreviada As String
        Public Property Abreviatura As String
    End Class

    Public Class Provincias
        Inherits EntityObject
        Public Property CodigoProvincia As String
        Public Property Nombre As String
    End Class

    Public Class Municipios
        Inherits EntityObject
        Public Property CodigoMunicipio As String
        Public Property CodigoProvincia As String
        Public Property Nombre As String

        Public ReadOnly Property Provincias As Provincias
            Get
                Return Referencia(Of Provincias)("CodigoProvincia")
            End Get
        End Property
    End Class

    ''' <summary>A postal code and one municipality it covers (a code may cover several).</summary>
    Public Class CodigosPostales
        Inherits EntityObject
        Public Property idCodigoPostal As Integer
        Public Property CodigoPostal As String
        Public Property CodigoMunicipio As String

        Public Property Municipios As Municipios
            Get
                Return Referencia(Of Municipios)("CodigoMunicipio")
            End Get
            Set(value As Municipios)
                FijaReferencia("CodigoMunicipio", value)
            End Set
        End Property
    End Class

    ''' <summary>A file that the member's side generates for a document (one per sending).</summary>
    Public Class FicherosColegiados
        Inherits EntityObject
        Public Property idFicheroColegiado As Integer
        Public Property idDocumento As Integer
        Public Property idFichero As Integer?
        Public Property idEstado As Integer?
        Public Property NumeroFichero As Integer
        Public Property FechaGeneracion As Date?
        Public Property FechaEnvio As Date?
        Public Property HashFichBase1 As String
        Public Property HashFichBase2 As String
        Public Property BloqueFirma As Byte()
        Public Property MedioEnvio As String
        Public Property idColegiadoEnviador As Integer?

        Public Property Documentos As Documentos
            Get
                Return Referencia(Of Documentos)("idDocumento")
            End Get
            Set(value As Documentos)
                FijaReferencia("idDocumento", value)
            End Set
        End Property

        Public ReadOnly Property Ficheros As Ficheros
            Get
                Return Referencia(Of Ficheros)("idFichero")
            End Get
        End Property

        ''' <summary>The file's state.</summary>
        Public ReadOnly Property Enumeraciones As Enumeraciones
            Get
                Return Referencia(Of Enumeraciones)("idEstado")
            End Get
        End Property

        ''' <summary>The member who sent the file.</summary>
        Public ReadOnly Property Colegiados As Colegiados
            Get
                Return Referencia(Of Colegiados)("idColegiadoEnviador")
            End Get
        End Property

        Public ReadOnly Property Firmantes As EntityCollection(Of Firmantes)
            Get
                Return Coleccion(Of Firmantes)("idFicheroColegiado")
            End Get
        End Property
    End Class

    ''' <summary>A member who has to sign a file.</summary>
    Public Class Firmantes
        Inherits EntityObject
        Public Property idFirmante As Integer
        Public Property idFicheroColegiado As Integer
        Public Property idColegiado As Integer
        Public Property HaFirmado As Boolean
        Public Property Firma As Integer?

        Public ReadOnly Property FicherosColegiados As FicherosColegiados
            Get
                Return Referencia(Of FicherosColegiados)("idFicheroColegiado")
            End Get
        End Property

        Public ReadOnly Property Colegiados As Colegiados
            Get
                Return Referencia(Of Colegiados)("idColegiado")
            End Get
        End Property

        Public Function FaltaFirmar() As Boolean
            Return Not HaFirmado
        End Function
    End Class

    ''' <summary>A file that the college returns for a document.</summary>
    Public Class FicherosColegio
        Inherits EntityObject
        Public Property idFicheroColegio As Integer
        Public Property idDocumento As Integer
        Public Property idTipoFichero As Integer?
        Public Property idFichero As Integer?
        Public Property NombreFichero As String
        Public Property HASH As String
        Public Property FechaIntroduccion As Date?
        Public Property FechaAcuseRecibo As Date?

        Public ReadOnly Property Documentos As Documentos
            Get
                Return Referencia(Of Documentos)("idDocumento")
            End Get
        End Property

        ''' <summary>The kind of file (TIPFIC.*).</summary>
        Public ReadOnly Property Enumeraciones As Enumeraciones
            Get
                Return Referencia(Of Enumeraciones)("idTipoFichero")
            End Get
        End Property

        Public Property Ficheros As Ficheros
            Get
                Return Referencia(Of Ficheros)("idFichero")
            End Get
            Set(value As Ficheros)
                FijaReferencia("idFichero", value)
            End Set
        End Property

        Public ReadOnly Property FicherosColegioSolicitados As EntityCollection(Of FicherosColegioSolicitados)
            Get
                Return Coleccion(Of FicherosColegioSolicitados)("idFicheroColegio")
            End Get
        End Property
    End Class

    ''' <summary>The content of a stored file.</summary>
    Public Class Ficheros
        Inherits EntityObject
        Public Property idFichero As Integer
        Public Property idTipo As Integer?
        Public Property NombreFichero As String
        Public Property FechaCreacion As Date?
        Public Property Fichero As Byte()
    End Class

    ''' <summary>A college file put at a member's disposal, and whether he downloaded it.</summary>
    Public Class FicherosColegioSolicitados
        Inherits EntityObject
        Public Property idFicheroSolicitado As Integer
        Public Property idColegiado As Integer
        Public Property idFicheroColegio As Integer?
        Public Property FechaSolicitud As Date?
        Public Property FechaPuestoADisposicion As Date?
        Public Property FechaDescarga As Date?
        Public Property FechaCancelacion As Date?

        Public ReadOnly Property FicherosColegio As FicherosColegio
            Get
                Return Referencia(Of FicherosColegio)("idFicheroColegio")
            End Get
        End Property
    End Class

    ''' <summary>A member's file requested by another member, and whether he downloaded it.</summary>
    Public Class FicherosColegiadosSolicitados
        Inherits EntityObject
        Public Property idFicheroColegiadoSolicitado As Integer
        Public Property idColegiado As Integer
        Public Property idFicheroColegiado As Integer?
        Public Property FechaSolicitud As Date?
        Public Property FechaPuestoADisposicion As Date?
        Public Property FechaDescarga As Date?
        Public Property FechaCancelacion As Date?

        Public ReadOnly Property FicherosColegiados As FicherosColegiados
            Get
                Return Referencia(Of FicherosColegiados)("idFicheroColegiado")
            End Get
        End Property
    End Class

    ''' <summary>A member (padre) allowed to act with another member's certificates (hijo).</summary>
    Public Class colegiadosrelacionados
        Inherits EntityObject
        Public Property idRelacion As Integer
        Public Property idColegiadoPadre As Integer
        Public Property idColegiadoHijo As Integer
        Public Property NIFColegiadoHijo As String

        ''' <summary>The related member (hijo).</summary>
        Public ReadOnly Property Colegiados1 As Colegiados
            Get
                Return Referencia(Of Colegiados)("idColegiadoHijo")
            End Get
        End Property

        Public ReadOnly Property certificadosrelacionados As EntityCollection(Of certificadosrelacionados)
            Get
                Return Coleccion(Of certificadosrelacionados)("idRelacion")
            End Get
        End Property
    End Class

    ''' <summary>A certificate of a related member, with its key container.</summary>
    Public Class certificadosrelacionados
        Inherits EntityObject
        Public Property idCertificadoRelacionado As Integer
        Public Property idRelacion As Integer
        Public Property CERT_ID As String
        Public Property CERT_ID_Relacionado As String
        Public Property Nombre As String
        Public Property Apellidos As String
        Public Property CIF As String
        Public Property Codigo As String
        Public Property CodigoPersonal As String
        Public Property Tipo As String
        Public Property Titulo As String
        Public Property TipoContenido As String
        Public Property Observaciones As String
        Public Property CausaRevocacion As String
        Public Property FechaCreacion As Date?
        Public Property FechaValidez As Date?
        Public Property FechaCaducidad As Date?
        Public Property FechaPeticionRevocacion As Date?
        Public Property FechaRevocacion As Date?
        Public Property Contenedor As Byte()

        Public Property colegiadosrelacionados As colegiadosrelacionados
            Get
                Return Referencia(Of colegiadosrelacionados)("idRelacion")
            End Get
            Set(value As colegiadosrelacionados)
                FijaReferencia("idRelacion", value)
            End Set
        End Property

        ''' <summary>Whether the certificate's key file is in the folder Ruta (ending in a separator): CIF_CERT_ID.bin, as the program writes it.</summary>
        Public Function ExisteFicheroCertificado(Ruta As String) As Boolean
            Return IO.File.Exists(Ruta & CIF & "_" & CERT_ID & ".bin")
        End Function
    End Class

    ''' <summary>A public certificate of the college's PKI (roots, authorities, the college's own).</summary>
    Public Class CertificadosPublicos
        Inherits EntityObject
        Public Property CERT_ID As String
        Public Property Codigo As String
        Public Property CIF As String
        Public Property CodigoPersonal As String
        Public Property TipoContenido As String
        Public Property Titulo As String
        Public Property FechaCreacion As Date?
        Public Property FechaValidez As Date?
        Public Property FechaCaducidad As Date?
        Public Property ContenedorClaves As Byte()
    End Class

    ''' <summary>A certificate revocation list of an authority of the college's PKI.</summary>
    Public Class CRL
        Inherits EntityObject
        Public Property idCRL As Integer
        Public Property CERT_ID As String
        Public Property Codigo As String
        Public Property Titulo As String
        Public Property Tipo_Contenido As String
        Public Property Numero_CRL As Integer?
        Public Property Fecha_Creacion As Date?
        Public Property Fecha_Proxima_Actualizacion As Date?
        Public Property Contenedor_CRL As Byte()
    End Class

    ''' <summary>A session of the program open against the database.</summary>
    Public Class Sesiones
        Inherits EntityObject
        Public Property idSesion As Integer
        Public Property Usuario As String
        Public Property ip As String
        Public Property FechaInicio As Date?
        Public Property FechaAutenticacion As Date?
    End Class

    ''' <summary>A saved screen layout.</summary>
    Public Class ficherosconfiguracion
        Inherits EntityObject
        Public Property idFicheroConfiguracion As Integer
        Public Property NombreFichero As String
        Public Property idColegiado As Integer?
        Public Property Fichero As Byte()
    End Class

End Namespace
