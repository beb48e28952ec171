Imports bdCOASVD

''' <summary>
''' Editing screen for one Entidades row, a promoter or a collaborator. A new row is given the
''' current member as idColegiadoAlta and the flag of its kind, which is what ucEntidades and the
''' promoter lists of the documents look for.
''' </summary>
Public Class ucEntidad
    Implements tsWPF.IApCabLin

#Region "Variables privadas"
    Private bd As bdCOASVD.COASVDEntities
    Private WithEvents apCL As tsWPF.ApCabLin
    ' True for promoters; any other kind is a collaborator, as in ucEntidades.
    Private _EsPromotor As Boolean
#End Region

    ''' <summary>
    ''' Tipo is "Promotores" or "Colaboradores", in any case.
    ''' </summary>
    Public Sub New(Tipo As String)
        InitializeComponent()
        _EsPromotor = (Tipo IsNot Nothing AndAlso Tipo.ToLower = "promotores")
    End Sub

    ReadOnly Property Titulo() As String Implements tsWPF.IApCabLin.Titulo
        Get
            Return If(_EsPromotor, "Promotor", "Colaborador")
        End Get
    End Property

    ReadOnly Property CampoIndice() As String Implements tsWPF.IApCabLin.CampoIndice
        Get
            Return "idEntidad"
        End Get
    End Property

    ReadOnly Property NombreTablaBase() As String Implements tsWPF.IApCabLin.NombreTablaBase
        Get
            Return "Entidades"
        End Get
    End Property

    Sub EstableceApCabLin(ApCabLin As tsWPF.ApCabLin) Implements tsWPF.IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub

    Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements tsWPF.IApCabLin.ObtieneContexto
        bd = bdCOASVD.Utilidades.NuevaConexion(dcn.BasesDatos(0), False)
        Return bd
    End Function

    Function ObtienePermisos() As tsWPF.Permisos Implements tsWPF.IApCabLin.ObtienePermisos
        Dim p As New tsWPF.Permisos
        p.Consultar = True
        p.Eliminar = True
        p.Modificar = True
        p.Otros = True
        p.Nuevos = True
        Return p
    End Function

    ''' <summary>
    ''' The razón social, or the screen's title while a new row has none.
    ''' </summary>
    Function ObtieneTituloPestaña() As String Implements tsWPF.IApCabLin.ObtieneTituloPestaña
        Dim ent As Entidades = apCL.DataContext
        If ent Is Nothing OrElse ent.RazonSocial.NothingAVacio = "" Then Return Titulo
        Return ent.RazonSocial
    End Function

    Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements tsWPF.IApCabLin.EstableceOrigenDatosAuxiliares
        ' Types of address, the same "TD" list as the works' addresses.
        cbTipoDomicilio.ItemsSource = (From t In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "TD").ToList
    End Sub

    ''' <summary>
    ''' Nothing means a new entity of this screen's kind, registered by the current member.
    ''' Otherwise the row with that idEntidad.
    ''' </summary>
    Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements tsWPF.IApCabLin.ObtieneDataContext
        Dim ent As Entidades
        If ValorCampoIndice Is Nothing Then
            ent = New Entidades
            ent.idColegiadoAlta = Comun.idColegiado
            ent.EsPromotor = _EsPromotor
            ent.EsColaborador = Not _EsPromotor
        Else
            Dim id As Integer = CInt(ValorCampoIndice)
            ent = (From x In bd.Entidades Where x.idEntidad = id).First
        End If
        Return ent
    End Function

End Class
