' Reports from an ArqInter whether the signer matching arq.idColegiado counts as having signed the
' newest file of the document, depending on that file's state. No files, or any exception, gives
' False.
Imports System.Globalization
Imports System.Windows.Data
Imports bdCOASVD

Namespace ConvertidoresPKI
Public Class HaFirmadoConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try

            Dim arq As ArqInter = value
            ' Unlike the enabling converter, an empty file list means "not signed" here.
            If arq.Documentos.FicherosColegiados.Count = 0 Then Return False
            Dim ultimofichero As FicherosColegiados = arq.Documentos.FicherosColegiados.OrderBy(Function(f) f.idFicheroColegiado).Last
            ' First throws when no signer matches arq.idColegiado, so that case reaches the Catch
            ' and returns False before any state is looked at.
            Dim fir As Firmantes = ultimofichero.Firmantes.Where(Function(f) f.Colegiados.idColegiado = arq.idColegiado).First

            If ultimofichero.idEstado = Estados.EstadosFicheros.Enviado Then
                ' A sent file counts as signed unless the document reached through the file is
                ' Aprobado.
                Return Not ultimofichero.Documentos.idEstado = Estados.EstadosDocumento.Aprobado
            ElseIf ultimofichero.idEstado = 50 Then
                Return fir.HaFirmado
            ElseIf ultimofichero.idEstado = 47 Then
                Return False
            End If
            ' Every file state other than Enviado, 50 and 47 counts as signed.
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace
