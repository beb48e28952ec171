' Decides from an ArqInter whether signing should be enabled, first from the document's state and,
' for document state 3, from the state of its newest file and the signer entry matching
' arq.idColegiado. Any exception along the navigation chain is written to debug output and yields
' False.
Imports System.Globalization
Imports System.Windows.Data
Imports bdCOASVD

Namespace ConvertidoresPKI
Public Class FirmarEnabledConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try

            Dim arq As ArqInter = value
            ' With no files yet there is nothing to inspect, so signing is enabled before any
            ' state is checked.
            If arq.Documentos.FicherosColegiados.Count = 0 Then Return True
            ' The newest file is the one with the highest idFicheroColegiado, not the last one in
            ' collection order.
            Dim ultimofichero As FicherosColegiados = arq.Documentos.FicherosColegiados.OrderBy(Function(f) f.idFicheroColegiado).Last
            ' Document states 2, 10 and 11 enable signing whatever the newest file's state is.
            If arq.Documentos.idEstado = 2 OrElse
               arq.Documentos.idEstado = 10 OrElse
               arq.Documentos.idEstado = 11 Then
                Return True
            End If
            If arq.Documentos.idEstado = 3 Then
                Select Case ultimofichero.idEstado
                    Case Estados.EstadosFicheros.Enviado
                        Return False
                    Case 50, 62
                        ' Only signers whose colegiado matches arq.idColegiado are kept. Exactly
                        ' one match enables signing only while it has not signed, and zero or
                        ' several matches enable it.
                        Dim firs As IEnumerable(Of Firmantes) = ultimofichero.Firmantes.Where(Function(fir) fir.Colegiados.idColegiado = arq.idColegiado)
                        If firs.Count = 1 Then
                            Return Not firs.First.HaFirmado
                        Else
                            Return True
                        End If
                    Case 47
                        Return True
                    Case Else
                        Return False
                End Select

            Else
                ' Every document state other than 2, 3, 10 and 11 disables signing.
                Return False
            End If
        Catch ex As Exception
            Debug.Write("firmarenabled converter exception: " & ex.Message)
            Return False
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace
