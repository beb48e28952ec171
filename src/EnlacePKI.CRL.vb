' Builds the data used to validate certificates of this PKI at a given reference date: the trusted
' root certificates and, for each authority, the newest revocation list that already existed at
' that date. The single function dv reads one root and the CRLs from the database through bd,
' takes a second root from embedded resource bytes, and stores the results in shared fields of the
' class that act as a cache. Later calls reuse that cache until it ages out or a different
' reference date is asked for. Each call then wraps the cached roots and CRLs in a fresh
' DatosValidacion carrying the requested policy flags and validation mode.
Imports System.Data.EntityClient
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.Web
Imports bdCOASVD.Utilidades
Imports PelroNix.Utilidades
Imports PelroNix.Win32
Imports SolderelCrypt
Imports PKICOAS
Imports PKICOAS.SolderelCrypto
Imports PKICOAS.SolicitudFirma
Imports System.Data.Objects
Imports System.Linq.Expressions

Partial Public Class EnlacePKI
#Region "Gestión de la CRL"
    ''' <summary>
    ''' Requires at least one RAIZ certificate and one RAIZ, CA-COLEGIO, CA-COLEGIADOS and
    ''' CA-EXTERNOS CRL created on or before FechaReferencia; otherwise First throws and the error
    ''' surfaces through the Catch below. The returned object is new on every call, but the arrays
    ''' it is given are the shared cached ones.
    ''' </summary>
    Friend Shared Function dv(bd As bdCOASVD.COASVDEntities, Politica As PKI_SOLDEREL.PoliticasCertEnum, FechaReferencia As DateTime,
                              Optional ForzarCRL As Boolean = True) As PKI_SOLDEREL.DatosValidacion
        ' Progress marker set after each loading step and reported in the error message. For
        ' example, a failure while reading the CA-COLEGIO CRL reports 4, because 4 is set just
        ' before that query.
        Dim Num As Integer = 0
        Try
            Const CertRaiz As String = "RAIZ"
            Const CertRaizG2 As String = "RAIZ-G2"
            Const CertColegio As String = "CA-COLEGIO"
            Const CertColegiados As String = "CA-COLEGIADOS"
            Const CertExternos As String = "CA-EXTERNOS"
            Const CertColegioG2 As String = "CA-COLEGIO-G2"
            Const CertColegiadosG2 As String = "CA-COLEGIADOS-G2"
            Const CertExternosG2 As String = "CA-EXTERNOS-G2"

            Dim CertRaiz_Cur As PKI_SOLDEREL.DatosCertificado
            Dim CertRaiz_Nue As PKI_SOLDEREL.DatosCertificado
            ' The same instant ft is compared with the cache stamp and, after a full reload,
            ' stored as the new stamp.
            Dim ft As DateTime = AhoraSqlServer(bd)
            ' Reload when nothing is cached, when over five hours have passed, e.g. after a load
            ' at 08:00 a call at 13:00 (exactly 5.0) reuses the cache and one at 13:01 reloads,
            ' or when the cache was chosen for another FechaReferencia.
            If (Not FechaUltActCert.HasValue) OrElse (ft.Subtract(FechaUltActCert.Value).TotalHours > 5) OrElse Not FechaReferenciaCert.Equals(FechaReferencia) Then
                ' When several RAIZ rows exist, the one with the latest FechaValidez is taken as
                ' the current root.
                CertRaiz_Cur = ObtieneDC(
                    (From c In bd.CertificadosPublicos
                     Where c.Codigo = CertRaiz
                     Order By c.FechaValidez Descending Select c) _
                    .First())
                Num = 1
                ' The G2 root is read from resource bytes, not from the database. The error, PIN
                ' and info outputs of the import are received but never read.
                Dim Bytes_CAs_Nuevos As Byte() = My.Resources.solderel_raiz_g2_pub
                Dim ClaveFich_CAs_Nuevos As String = "<MEMORIA>"
                Dim ErrorImportar_NoUtilizado As String = Nothing
                Dim TextoPIN_NoUtilizado As String = Nothing
                Dim Info_NoUtilizado As PKI_SOLDEREL.InfoFichGeneral = Nothing
                CertRaiz_Nue = PKI_SOLDEREL.DatosCertificado.ImportarDesdeFichGeneral(Bytes_CAs_Nuevos, ClaveFich_CAs_Nuevos,
                                                                                  ErrorImportar_NoUtilizado,
                                                                                  TextoPIN_NoUtilizado,
                                                                                  Info_NoUtilizado)
                Num = 2
                ' The G2 root is trusted only from its ValidoDesde on. A reference date one day
                ' before that date yields a single-root array; from that date onward both roots
                ' are trusted.
                If CertRaiz_Nue.ValidoDesde > FechaReferencia Then
                    raices = New PKI_SOLDEREL.DatosCertificado() {CertRaiz_Cur}
                Else
                    raices = New PKI_SOLDEREL.DatosCertificado() {CertRaiz_Cur, CertRaiz_Nue}
                End If
                ' Among CRLs created no later than the reference date, the one with the latest
                ' next-update date wins, so validating at a past date uses the lists that existed
                ' then.
                drRaiz = ObtieneDatosCRL(
                    (From c In bd.CRL
                     Where c.Codigo = CertRaiz And c.Fecha_Creacion <= FechaReferencia
                     Order By c.Fecha_Proxima_Actualizacion Descending
                     Select c).First())
                Num = 3
                ' G2 CRLs are optional; when none match, the shared field stays Nothing.
                drRaizG2 = Nothing : drColegioG2 = Nothing : drColegiadosG2 = Nothing : drExternosG2 = Nothing
                If bd.CRL.Any(
                    Function(x) x.Codigo = CertRaizG2 And x.Fecha_Creacion <= FechaReferencia) Then
                    drRaizG2 = ObtieneDatosCRL(
                        (From c In bd.CRL
                         Where c.Codigo = CertRaizG2 And c.Fecha_Creacion <= FechaReferencia
                         Order By c.Fecha_Proxima_Actualizacion Descending
                         Select c).First())

                End If
                Num = 4
                drColegio = ObtieneDatosCRL(
                     (From c In bd.CRL
                      Where c.Codigo = CertColegio And c.Fecha_Creacion <= FechaReferencia
                      Order By c.Fecha_Proxima_Actualizacion Descending
                      Select c).First())
                Num = 5
                If bd.CRL.Any(
                    Function(x) x.Codigo = CertColegioG2 And x.Fecha_Creacion <= FechaReferencia) Then
                    drColegioG2 = ObtieneDatosCRL(
                        (From c In bd.CRL
                         Where c.Codigo = CertColegioG2 And c.Fecha_Creacion <= FechaReferencia
                         Order By c.Fecha_Proxima_Actualizacion Descending
                         Select c).First())
                End If
                Num = 6
                drColegiados = ObtieneDatosCRL(
                      (From c In bd.CRL
                       Where c.Codigo = CertColegiados And c.Fecha_Creacion <= FechaReferencia
                       Order By c.Fecha_Proxima_Actualizacion Descending
                       Select c).First())
                Num = 7
                If bd.CRL.Any(
                    Function(x) x.Codigo = CertColegiadosG2 And x.Fecha_Creacion <= FechaReferencia) Then
                    drColegiadosG2 = ObtieneDatosCRL(
                        (From c In bd.CRL
                         Where c.Codigo = CertColegiadosG2 And c.Fecha_Creacion <= FechaReferencia
                         Order By c.Fecha_Proxima_Actualizacion Descending
                         Select c).First())
                End If
                Num = 8
                drExternos = ObtieneDatosCRL(
                    (From c In bd.CRL
                     Where c.Codigo = CertExternos And c.Fecha_Creacion <= FechaReferencia
                     Order By c.Fecha_Proxima_Actualizacion Descending
                     Select c).First())
                Num = 9
                If bd.CRL.Any(
                    Function(x) x.Codigo = CertExternosG2 And x.Fecha_Creacion <= FechaReferencia) Then
                    drExternosG2 = ObtieneDatosCRL(
                       (From c In bd.CRL
                        Where c.Codigo = CertExternosG2 And c.Fecha_Creacion <= FechaReferencia
                        Order By c.Fecha_Proxima_Actualizacion Descending
                        Select c).First())
                End If
                Num = 10
                ' The array always has eight slots: the four mandatory CRLs come first, followed
                ' by the G2 ones. Any G2 slot whose CRL was not found holds Nothing.
                crls = New PKI_SOLDEREL.DatosCRL() {drRaiz, drColegio, drColegiados, drExternos,
                                                drColegioG2, drColegiadosG2, drExternosG2,
                                                drRaizG2}
                Num = 11
                ' The stamps are written only after every load has succeeded. If a load fails, the
                ' old stamps stay, so the next call does not reuse the cache for this date and
                ' loads again.
                FechaUltActCert = ft
                FechaReferenciaCert = FechaReferencia
            End If
            ' Built from the shared arrays whether they were just reloaded or reused from the
            ' cache.
            Dim R As New PKI_SOLDEREL.DatosValidacion(FechaReferencia, raices, crls)
            Num = 12
            R.FlagsPoliticasCertPermitidas = Politica
            ' Without ForzarCRL validation is limited to the CRLs loaded here.
            If Not ForzarCRL Then
                R.ModoValidacion = PKI_SOLDEREL.ModoValidacionEnum.SoloCache
            End If
            Num = 12
            Return R
        Catch ex As Exception
            ' The message includes the progress marker and the stack trace, and the original
            ' exception is kept as the inner exception.
            Throw New Exception("Error en dv2 " & ex.Message & " punto: " & Num.ToString() & vbCrLf & ex.StackTrace, ex)
        End Try
    End Function


#End Region

End Class
