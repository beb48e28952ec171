' WPF value converters for the screens' bindings, each turning one bound value into display text,
' a brush, a visibility or a Boolean. They keep no state. DocumentosConverter reads
' Comun.idColegiado, and ValidezCertificadosConverter opens a database connection on each
' conversion. Every ConvertBack returns the value unchanged or Nothing, so the bindings are
' effectively one-way. Several converters catch every exception and return empty text or Hidden,
' so a bad value shows blank instead of breaking the binding.
Imports tsl5
Imports tsWPF
Imports System.Globalization
Imports DevExpress.Xpf
Imports DevExpress.Data
Imports System.Windows.Data
Imports System.Windows
Imports System.ServiceModel
Imports PKICOAS
Imports System.Windows.Media

Namespace Convertidores
Public Class DocumentosConverter
  Implements IValueConverter

  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' value must be a Trabajos. The result keeps only the documents where Comun.idColegiado is
    ' among the ArqInter participants, as a new list each time.
    Return CType(value, bdCOASVD.Trabajos).Documentos.Where(Function(d) d.ArqInter.Any(Function(a) a.idColegiado = Comun.idColegiado)).ToList
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    ' Returns Nothing, so nothing is written back through the binding.
    Return Nothing
  End Function
End Class

Public Class NombreFicheroConverter
  Implements IValueConverter

  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    If Not value Is Nothing Then
      ' value must be a List(Of Object) whose items expose content, which is read late-bound. At
      ' least one item is needed, since l(0) decides the branch.
      Dim l As List(Of Object) = value
      Dim Cadena As String = ""
      ' The first item's type decides for the whole list: file items give FullName, and any other
      ' item is cast to Nodo for RutaFichero.
      If l(0).content.GetType Is GetType(ExploradorOrigen.FileSystemItemModel) Then
        ' Every path ends with CR LF, including the last, so two files give "a" CR LF "b" CR LF.
        For Each fi As Object In l
          Cadena &= CType(fi.content, ExploradorOrigen.FileSystemItemModel).FullName & Chr(13) + Chr(10)
        Next
      Else
        For Each elemento As Object In l
          Cadena &= CType(elemento.content, Nodo).RutaFichero & Chr(13) + Chr(10)
        Next
      End If
      Return Cadena
    Else
      Return ""
    End If
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return value
  End Function
End Class

Public Class NodoDestinoConverter
  Implements IValueConverter

  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    Try
      If Not value Is Nothing Then
        Dim nodoActual As Nodo = value
        ' A node with an empty Apartado shows its parent's section instead, e.g. ApartadoPadre
        ' "2.1" and DescripcionPadre "Memoria" give "2.1 Memoria".
        If nodoActual.Apartado = "" Then
          Return nodoActual.ApartadoPadre & " " & nodoActual.DescripcionPadre
        Else
          Return nodoActual.Apartado & " " & nodoActual.Descripcion
        End If
      Else
        Return ""
      End If
    Catch Ex As Exception
      Debug.WriteLine(Ex.Message & vbCrLf & Ex.StackTrace)
      Return ""
    End Try
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return value
  End Function
End Class

Public Class ColorDestinoConverter
  Implements IValueConverter

  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' value goes through CInt to the drop-target enum. None gives light pink, and any other target
    ' gives light cyan.
    Dim v As DevExpress.Xpf.Grid.DropTargetType = CInt(value)
    Select Case v
      Case DevExpress.Xpf.Grid.DropTargetType.None
        Return New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightPink)
      Case Else
        Return New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.LightCyan)
    End Select
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return value
  End Function
End Class

Public Class DestinoVisibleConverter
  Implements IValueConverter

  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    Try
      If Not value Is Nothing Then
        Dim v As DevExpress.Xpf.Grid.DropTargetType = CInt(value)
        Select Case v
          ' None, Nothing and any conversion failure all give Hidden, which keeps the element's
          ' layout space, unlike Collapsed.
          Case DevExpress.Xpf.Grid.DropTargetType.None
            Return Windows.Visibility.Hidden
          Case Else
            Return Windows.Visibility.Visible
        End Select
      Else
        Return Windows.Visibility.Hidden
      End If
    Catch Ex As Exception
      Return Windows.Visibility.Hidden
    End Try
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return value
  End Function
End Class

End Namespace


Namespace ConvertidoresPKI
Public Class ExistenLineasConverter
    Implements IValueConverter
#Region "Miembros de IValueConverter"

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' value must be a non-null sequence; the result is True when it has at least one item.
        Dim l As IEnumerable(Of Object) = value
        Return l.Count > 0
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function

#End Region
End Class

Public Class ValidezCertificadosConverter
  Implements IValueConverter
  Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    If value Is Nothing Then Return ""
    Try
      Dim cn = bdCOASVD.Utilidades.NuevaConexion(bdCOASVD.Utilidades.bdSOLDEREL, False)

      Dim c As bdCOASVD.certificadosrelacionados = value
      Dim DatosCert = EnlacePKI.ObtieneDC(c, True)
      ' Validity is judged at the database server's current time rather than the local clock, and
      ' that date is the one shown.
      Dim ahora = bdCOASVD.Utilidades.AhoraSqlServer(cn)

      ' Validation data for the PIK_POL_PRUEBAS policy, built on the same connection and time.
      Dim d As PKI_SOLDEREL.DatosValidacion = EnlacePKI.dv(cn, PKI_SOLDEREL.PoliticasCertEnum.PIK_POL_PRUEBAS, ahora, True)

      Dim msg As String = ""
      ' When EsValido fails, it fills msg with the reason, and that text follows the label.
      If DatosCert.EsValido(d, msg) Then
        ' ToLongDateString formats with the thread's current culture, not the culture argument.
        Return "Certificado Válido (" & ahora.ToLongDateString & ")"
      Else
        Return "CERTIFICADO NO VÁLIDO: " & msg
      End If
    Catch ex As Exception
      Return ""
    End Try
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return value
  End Function
End Class

Public Class CertificadosToStringConverter
  Implements IValueConverter
  Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    If value Is Nothing Then Return ""
    Try
      Dim c As bdCOASVD.certificadosrelacionados = value
      ' The text is the certificate data's own ToString, and failures give empty text.
      Dim d = EnlacePKI.ObtieneDC(c, True)
      Return d.ToString
    Catch ex As Exception
      Return ""
    End Try
  End Function
  Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return value
  End Function
End Class

Public Class ColegiadoConverter
  Implements IValueConverter


#Region "Miembros de IValueConverter"

  Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    ' Returns this same fixed text for any value, including Nothing.
    Return "prueba, prueba"
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Return value
  End Function

#End Region
End Class
End Namespace
