' Builds an urgent visado request PDF for a document. It first requires that the job's newest
' professional-assignment communication is in an accepted state and that property data exists. It
' then collects job, owner, architect and date values into a Hashtable keyed by form field name.
' Finally it fills the embedded SOLVISURG form with those values and writes the result to the
' destination path.
Imports SOLDEREL.Interfaz.CodigosSOLDEREL
Imports tsl5
Imports tsl5.Extensiones
Imports PKICOAS
Imports TSpdfUtils
Imports System.IO
Imports SOLDEREL.Interfaz.Tipos.Utilidades
Imports iTextSharp.text
Imports System.Text.Json
Imports SOLDEREL.Interfaz.WCF.Tipos.SVDReturns
Imports System.ServiceModel
Imports TSpdf.pdfa
Imports bdCOASVD

Partial Public Class Comun
    Friend Shared Sub GeneraPDFVisadoUrgente(ByVal doc As bdCOASVD.Documentos, ByVal FicheroDestino As String)
        Try
            ' Matches on the lower-cased type code, so differences in case in the stored code
            ' still match, and documents with idEstado 1 are skipped.
            Dim lstComOE As IEnumerable(Of bdCOASVD.Documentos) = doc.Trabajos.Documentos.ToList.Where(Function(x) x.idEstado <> 1 AndAlso x.idTipoDocumento.HasValue AndAlso x.TiposDocumentos.Codigo.ToLower = "comun.encargo prof.")

            If lstComOE.Count = 0 Then
                Throw New TSException("Antes de generar un documento con solicitud de visado urgente, debe rellenar completamente una comunicación de encargo, firmarla y enviarla", "ADVERTENCIA.SOLICITUD_URGENTE", Nothing)
            End If

            ' Only the newest candidate by idDocumento counts, so an older approved one cannot
            ' satisfy the check if a later one is in another state.
            With lstComOE.OrderByDescending(Function(x) x.idDocumento).First
                If Not (.idEstado = Estados.EstadosDocumento.Aprobado OrElse
              .idEstado = Estados.EstadosDocumento.ConformeSinLegalizacion OrElse
              .idEstado = Estados.EstadosDocumento.ConformeLegalizado) Then
                    Throw New TSException("Antes de generar un documento con solicitud de visado urgente, debe rellenar completamente una comunicación de encargo, firmarla y enviarla", "ADVERTENCIA.SOLICITUD_URGENTE", Nothing)
                End If
            End With

            ' The old file is removed before the property check, so a later failure leaves no file
            ' at the destination.
            If File.Exists(FicheroDestino) Then
                File.Delete(FicheroDestino)
            End If

            Dim _ht As New Hashtable

            If doc.Propiedades.Count = 0 Then
                Throw New Exception("Antes de generar un documento con solicitud de visado urgente, debe rellenar completamente los datos de la propiedad.")
            End If

            _ht.Add("Expediente", doc.Trabajos.NumeroExpediente)
            _ht.Add("Emplazamiento", If(doc.Trabajos.Enumeraciones3 Is Nothing,
                                        doc.Trabajos.Domicilio,
                                        doc.Trabajos.Enumeraciones3.Descripcion & " " & doc.Trabajos.Domicilio))
            _ht.Add("Localidad", doc.Trabajos.Municipios.Nombre & " (" & doc.Trabajos.Municipios.Provincias.Nombre & ")")

            Dim _Propietario As String = ""
            Dim indice As Integer = 0
            For indice = 0 To doc.Propiedades.Count - 1
                ' Two owners A and B give " - A - B"; Substring(3) turns this into "A - B".
                _Propietario = _Propietario & " - " & doc.Propiedades(indice).Entidades.RazonSocial

            Next

            ' A single owner with an empty name yields " - " (length 3), which is rejected.
            If _Propietario.Length < 4 Then
                Throw New Exception("Error en la Razón Social del promotor.")
            End If
            _ht.Add("Propietario", _Propietario.Substring(3))
            ' At most five architects fill the fields Nombre1/NumCol1 through Nombre5/NumCol5; an
            ' empty ArqInter fills none.
            For indice = 0 To Math.Min(4, doc.ArqInter.Count - 1)
                _ht.Add("Nombre" & (indice + 1).ToString, doc.ArqInter(indice).Colegiados.Apellidos & ", " & doc.ArqInter(indice).Colegiados.Nombre)
                _ht.Add("NumCol" & (indice + 1).ToString, doc.ArqInter(indice).Colegiados.NumeroColegiado)
            Next
            Dim Hoy As DateTime = bdCOASVD.Utilidades.AhoraSqlServer(Nothing)

            _ht.Add("Dia", Hoy.Day.ToString)
            _ht.Add("Mes", Hoy.MesCastellano)
            _ht.Add("Ano", Hoy.Year.ToString)

            tsl5.Utilidades.ByteArrayAFichero(pdf.RellenaFormularioPDF(My.Resources.SOLVISURG, _ht, True), FicheroDestino, False)

        Catch em As TSException
            ' TSException warnings reach the caller unwrapped; any other error is wrapped with its
            ' stack trace appended to the message.
            Throw em
        Catch ex As Exception
            Throw New Exception(ex.Message & vbCrLf & ex.StackTrace, ex)
        End Try
    End Sub

End Class
