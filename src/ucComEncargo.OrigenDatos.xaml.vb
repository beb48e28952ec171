' Fills the control's lookup dropdowns from the data context bd, scoped to the current
' idColegiado. The promoter and collaborator lists each merge two sources: entities reached
' through ArqInter documents and entities that this idColegiado registered. Each merged list is
' reduced to one item per idEntidad and sorted by RazonSocial. The intervention-type and
' address-type lists are taken from enumeration groups. bd and idColegiado must be set before the
' call.
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports tsWPF

Partial Public Class ucComEncargo
    Inherits UserControl
    Implements IApCabLin


    Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares
        ' Origen Datos dropdowns
        Dim dsPromotores = (From x In bd.Entidades
                            Let EntPropsEI = (From y In x.Propiedades
                                              From z In y.Documentos.ArqInter
                                              Where z.idColegiado = idColegiado).Any
                            Where EntPropsEI
                            Select x).ToList
        ' Same test as the promoter query, but reached through the entity's Colaboradores.
        Dim dsColaboradores = (From x In bd.Entidades
                               Let Entidadesdoc = (From y In x.Colaboradores
                                                   From z In y.Documentos.ArqInter
                                                   Where z.idColegiado = idColegiado).Any
                               Where Entidadesdoc
                               Select x).ToList
        ' Entities registered by this idColegiado and flagged EsPromotor, included even when no
        ' document links them.
        Dim dsPromotoresAlta = (From x In bd.Entidades
                                Where x.idColegiadoAlta = idColegiado AndAlso x.EsPromotor).ToList
        Dim dsColaboradoresAlta = (From x In bd.Entidades
                                   Where x.idColegiadoAlta = idColegiado AndAlso x.EsColaborador).ToList

        ' Grouping by idEntidad keeps the first entity for each id, so an entity found by both
        ' queries (for example idEntidad 7) appears once in the dropdown.
        cbPropiedades.ItemsSource = (dsPromotores.Union(dsPromotoresAlta)).GroupBy(function(x) x.idEntidad) _
                                                                                .Select(function(x) x.FirstOrDefault) _
                                                                                         .OrderBy(Function(x) x.RazonSocial) _
                                                                                         .ToList
        cbColaboradores.ItemsSource = (dsColaboradores.Union(dsColaboradoresAlta)).GroupBy(function(x) x.idEntidad) _
                                                                                  .Select(function(x) x.FirstOrDefault) _
                                                                                           .OrderBy(Function(x) x.RazonSocial) _
                                                                                           .ToList

        ' Enumerations whose group code is "TI".
        cbTipoIntervencion.ItemsSource = (From t In bd.Enumeraciones
                                          Where t.GruposEnumeraciones.Grupo = "TI").ToList

        ' Enumerations whose group code is "TD".
        cbTipoDomicilio.ItemsSource = (From t As bdCOASVD.Enumeraciones In bd.Enumeraciones
                                       Where t.GruposEnumeraciones.Grupo = "TD").ToList

    End Sub


End Class
