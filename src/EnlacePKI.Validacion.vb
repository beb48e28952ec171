' Builds a certificate-validation context for a policy at a reference date. It loads the stored
' root certificate with the latest FechaValidez and an embedded G2 root, then picks, for each
' issuing authority, the CRL created on or before that date with the latest
' Fecha_Proxima_Actualizacion. Roots and CRLs are packed into a DatosValidacion. The shared fields
' raices, crls, the dr* CRL fields, FechaUltActCert and FechaReferenciaCert are overwritten on
' every successful call, so other code reading them sees the latest context.
Imports PKICOAS
Imports tsUtilsPDF
Imports bdCOASVD
Imports System.ServiceModel
Imports PelroNix.ServicioSOLDEREL
Imports tsWPF
Imports bdLocalVD
Imports tsZIP
Imports DevExpress.Xpf.Core
Imports System.Security.AccessControl
Imports System.Text.Json

Partial Public Class EnlacePKI
    ''' <param name="ForzarCRL">En modo online si es False no se fuerza descarga de CLR</param>
    Friend Shared Function dv(Politica As PKI_SOLDEREL.PoliticasCertEnum, FechaReferencia As System.DateTime, Optional ForzarCRL As Boolean = True) As PKI_SOLDEREL.DatosValidacion

        ' punto records the last step reached, so the wrapped exception in the Catch shows where
        ' the failure happened.
        Dim punto As Integer = 0

        Try
            Dim Conexion = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
            Dim dvResultado As PKI_SOLDEREL.DatosValidacion
            Dim ConexionCRL = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)
            Dim cActual As PKI_SOLDEREL.DatosCertificado
            ' First throws if there is no RAIZ certificate. The descending order makes it return
            ' the certificate with the latest FechaValidez.
            cActual = ObtieneDC((From c In Conexion.CertificadosPublicos
                                 Where c.Codigo = "RAIZ" Order By c.FechaValidez Descending).First)
            punto = 1
            Dim cVigente As PKI_SOLDEREL.DatosCertificado
            ' The G2 root comes from an embedded resource, not from the database, so it is
            ' available even when no G2 row is stored.
            cVigente = PKI_SOLDEREL.DatosCertificado.ImportarDesdeFichGeneral(My.Resources.solderel_raiz_g2_pub, "<MEMORIA>", Nothing, Nothing, Nothing, True)

            punto = 2

            ' The G2 root is trusted only once it is valid. For example, if the reference date
            ' falls before its ValidoDesde, raices holds just the stored root.
            If cVigente.ValidoDesde > FechaReferencia Then
                raices = {cActual}

            Else
                raices = {cActual, cVigente}
            End If

            punto = 3
            ' A missing root CRL is a hard error with a readable message rather than an
            ' empty-sequence exception from First.
            If (From c In ConexionCRL.CRL Where c.Codigo = "RAIZ" And c.Fecha_Creacion <= FechaReferencia
                Order By c.Fecha_Proxima_Actualizacion Descending).Any Then
                drRaiz = ObtieneDatosCRL((From c In ConexionCRL.CRL Where c.Codigo = "RAIZ" And c.Fecha_Creacion <= FechaReferencia
                    Order By c.Fecha_Proxima_Actualizacion Descending).First)
            Else
                Throw New Exception("No se encuentra CRL RAIZ para la fecha de referencia " & FechaReferencia.ToLongDateString)
            End If
            punto = 4
            ' G2 lists are optional; the field stays Nothing when none was created by the
            ' reference date.
            drRaizG2 = Nothing : drColegioG2 = Nothing : drColegiadosG2 = Nothing : drExternosG2 = Nothing
            If ConexionCRL.CRL.Any(Function(x) x.Codigo = "RAIZ-G2" And x.Fecha_Creacion <= FechaReferencia) Then
                drRaizG2 = ObtieneDatosCRL((From c In ConexionCRL.CRL Where c.Codigo = "RAIZ-G2" And c.Fecha_Creacion <= FechaReferencia
                    Order By c.Fecha_Proxima_Actualizacion Descending).First)
            End If
            punto = 5
            ' The CA-COLEGIO, CA-COLEGIADOS and CA-EXTERNOS lists are required. If none exists for
            ' the date, First throws, and the Catch wraps that error with the current punto.
            drColegio = ObtieneDatosCRL((From c In ConexionCRL.CRL Where c.Codigo = "CA-COLEGIO" And c.Fecha_Creacion <= FechaReferencia
                Order By c.Fecha_Proxima_Actualizacion Descending).First)
            punto = 6
            If ConexionCRL.CRL.Any(Function(x) x.Codigo = "CA-COLEGIO-G2" And x.Fecha_Creacion <= FechaReferencia) Then
                drColegioG2 = ObtieneDatosCRL((From c In ConexionCRL.CRL Where c.Codigo = "CA-COLEGIO-G2" And c.Fecha_Creacion <= FechaReferencia
                    Order By c.Fecha_Proxima_Actualizacion Descending).First)
            End If
            punto = 7
            drColegiados = ObtieneDatosCRL((From c In ConexionCRL.CRL Where c.Codigo = "CA-COLEGIADOS" And c.Fecha_Creacion <= FechaReferencia
                Order By c.Fecha_Proxima_Actualizacion Descending).First)
            punto = 8
            If ConexionCRL.CRL.Any(Function(x) x.Codigo = "CA-COLEGIADOS-G2" And x.Fecha_Creacion <= FechaReferencia) Then
                drColegiadosG2 = ObtieneDatosCRL((From c In ConexionCRL.CRL Where c.Codigo = "CA-COLEGIADOS-G2" And c.Fecha_Creacion <= FechaReferencia
                    Order By c.Fecha_Proxima_Actualizacion Descending).First)
            End If


            punto = 9
            drExternos = ObtieneDatosCRL((From c In ConexionCRL.CRL Where c.Codigo = "CA-EXTERNOS" And c.Fecha_Creacion <= FechaReferencia
                Order By c.Fecha_Proxima_Actualizacion Descending).First)
            punto = 9
            If ConexionCRL.CRL.Any(Function(x) x.Codigo = "CA-EXTERNOS-G2" And x.Fecha_Creacion <= FechaReferencia) Then
                drExternosG2 = ObtieneDatosCRL((From c In ConexionCRL.CRL Where c.Codigo = "CA-EXTERNOS-G2" And c.Fecha_Creacion <= FechaReferencia
                    Order By c.Fecha_Proxima_Actualizacion Descending).First)
            End If


            punto = 10
            ' The array always has eight slots, in a fixed order with the G2 lists last. Any G2
            ' slot can be Nothing when that list did not exist yet.
            crls = {drRaiz, drColegio, drColegiados, drExternos, drRaizG2, drColegioG2, drColegiadosG2, drExternosG2}

            punto = 11
            ' The update timestamp is taken from the database server clock, not from the local
            ' machine.
            FechaUltActCert = bdCOASVD.Utilidades.AhoraSqlServer(Conexion)
            FechaReferenciaCert = FechaReferencia
            dvResultado = New PKI_SOLDEREL.DatosValidacion(FechaReferencia, raices, crls, Nothing, Nothing, Nothing)


            punto = 12
            dvResultado.FlagsPoliticasCertPermitidas = Politica
            punto = 13
            ' The default, True, keeps whatever mode the constructor set. False restricts
            ' validation to cached CRLs.
            If (ForzarCRL = False) Then
                dvResultado.ModoValidacion = PKI_SOLDEREL.ModoValidacionEnum.SoloCache
            End If
            Return dvResultado


        Catch ex As Exception
            ' The rethrown exception carries the step and the stack trace in its message and keeps
            ' the original exception as InnerException.
            Throw New Exception("Error en dv1" & ex.Message & " punto " & punto.ToString & vbCrLf & ex.StackTrace, ex)

        End Try

    End Function


End Class
