' Enables payment from an ArqInter only while nobody has signed any of the document's files and no
' advance-payment reference is set. Failures are logged to debug output and disable it.
Imports System.Globalization
Imports System.Windows.Data
Imports bdCOASVD

Namespace ConvertidoresPKI
Public Class PagarEnabledConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim arq As ArqInter = value
            ' The Or is not short-circuited, so both tests always run. Example: two files with no
            ' signer that has signed, and an empty reference, gives Not (False Or False), which is
            ' True.
            Return Not (arq.Documentos.FicherosColegiados.Any(Function(x) x.Firmantes.Any(Function(f) f.HaFirmado)) Or arq.Documentos.ReferenciaPagoAnticipado <> "")
        Catch ex As Exception
            Debug.Write("pagarenabled converter exception: " & ex.Message)
            Return False
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace
