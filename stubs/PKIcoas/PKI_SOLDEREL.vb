' Stand-in for the PKI library PKIcoas: PKI_SOLDEREL, the college's PKI (shared settings, password cache, hashes and the file formats' common parts).
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports WF = System.Windows.Forms

Namespace PKICOAS

    ''' <summary>
    ''' Every file and container of this library is: an ASCII magic text, the SHA-256 of all the bytes after
    ''' it (32 bytes), then its fields (BinaryWriter, UTF-8). A changed byte fails the check on reading.
    ''' </summary>
    Partial Public Class PKI_SOLDEREL

        <Flags>
        Public Enum PoliticasCertEnum
            FirmaEnTrabajosColegiados = 1
            FIR_ADMON_USO = 2
            ARQUITECTO = 4
            NORMAL = 8
            RC_AC_AP = 16
            PIK_POL_PRUEBAS = 32
        End Enum

        Public Enum ModoValidacionEnum
            ''' <summary>Each issuer needs a current revocation list.</summary>
            Normal = 0
            ''' <summary>Only the lists given (the cached ones) are used: each issuer needs a current one among them.</summary>
            SoloCache = 1
            ''' <summary>No revocation check.</summary>
            SinCRL = 2
        End Enum

        Private Const Algoritmo As String = "SHA256WITHRSA"
        Private Shared ReadOnly Vacio As Byte() = {}

#Region "Passwords"

        ''' <summary>False: private keys are opened only with passwords in the cache, no dialog is shown.</summary>
        Public Shared Property ModoInteractivo As Boolean = True

        ''' <summary>Minutes a password stays in the cache after its last use; 0 keeps none.</summary>
        Public Shared Property MaxMinutosInactividadContraseñasEnCache As Integer

        ''' <summary>Asks for a password showing the given text; returns Nothing when cancelled. A host or a test may replace it.</summary>
        Public Shared SolicitarContraseña As Func(Of String, String) = AddressOf DialogoContraseña

        ' Key id → (password encrypted with ClaveCache, time of last use).
        Private Shared ReadOnly Cache As New Dictionary(Of String, Tuple(Of Byte(), Date))
        Private Shared ClaveCache As Byte() = Aleatorio(32)

        ''' <summary>Sets the key that keeps the cached passwords encrypted in memory: PBKDF2 of Clave with Iteraciones rounds and Sal (random when Nothing).</summary>
        Public Shared Sub A(Clave As Byte(), Iteraciones As Integer, Sal As Byte())
            ClaveCache = New Rfc2898DeriveBytes(Clave, If(Sal, Aleatorio(16)), Iteraciones).GetBytes(32)
            VaciarCacheContraseñas()
        End Sub

        Public Shared Sub VaciarCacheContraseñas()
            Cache.Clear()
        End Sub

        Private Shared Function ContraseñaEnCache(Id As String) As String
            Dim e As Tuple(Of Byte(), Date) = Nothing
            If Not Cache.TryGetValue(Id, e) Then Return Nothing
            If (Now - e.Item2).TotalMinutes > MaxMinutosInactividadContraseñasEnCache Then Cache.Remove(Id) : Return Nothing
            Cache(Id) = Tuple.Create(e.Item1, Now)
            Return Encoding.UTF8.GetString(Cifrar(e.Item1, ClaveCache, False))
        End Function

        Private Shared Sub GuardarEnCache(Id As String, Contraseña As String)
            If MaxMinutosInactividadContraseñasEnCache > 0 Then Cache(Id) = Tuple.Create(Cifrar(Encoding.UTF8.GetBytes(Contraseña), ClaveCache, True), Now)
        End Sub

        Private Shared Function NuevaContraseña(Titulo As String) As String
            Dim pin = SolicitarContraseña("Nueva contraseña para el certificado " & Titulo)
            If String.IsNullOrEmpty(pin) Then Throw Cancelado()
            Return pin
        End Function

        Private Shared Function Cancelado() As TSException
            Return New TSException("Proceso cancelado por el usuario", "PROCESO_CANCELADO.CONTRASEÑA")
        End Function

        Private Shared Function DialogoContraseña(Texto As String) As String
            Using f As New WF.Form With {.Text = "Contraseña", .Width = 440, .Height = 230, .TopMost = True,
                                         .FormBorderStyle = WF.FormBorderStyle.FixedDialog, .StartPosition = WF.FormStartPosition.CenterScreen},
                  t As New WF.TextBox With {.Left = 10, .Top = 110, .Width = 400, .UseSystemPasswordChar = True},
                  ok As New WF.Button With {.Text = "Aceptar", .Left = 240, .Top = 145, .DialogResult = WF.DialogResult.OK},
                  no As New WF.Button With {.Text = "Cancelar", .Left = 330, .Top = 145, .DialogResult = WF.DialogResult.Cancel}
                f.Controls.AddRange({New WF.Label With {.Text = Texto, .Left = 10, .Top = 10, .Width = 400, .Height = 95}, t, ok, no})
                f.AcceptButton = ok : f.CancelButton = no
                Return If(f.ShowDialog() = WF.DialogResult.OK, t.Text, Nothing)
            End Using
        End Function

#End Region

#Region "Hashes, names and dates"

        ''' <summary>SHA-1 of the file, upper-case hex.</summary>
        Public Shared Function CalcularHashSHA1(Fichero As String) As String
            Using fs = File.OpenRead(Fichero), h = SHA1.Create()
                Return Hex(h.ComputeHash(fs))
            End Using
        End Function

        ''' <summary>SHA-256 of the file, upper-case hex.</summary>
        Public Shared Function CalcularHashSHA256(Fichero As String) As String
            Using fs = File.OpenRead(Fichero)
                Return Hex(Copiar(fs, Stream.Null, Long.MaxValue))
            End Using
        End Function

        ''' <summary>HMAC-SHA256 of the file keyed with the 4 bytes of Clave; hex when Hexadecimal, else Base64.</summary>
        Public Shared Function CalcularHashSHA256fichDeshabilitado(Fichero As String, Clave As Integer, Hexadecimal As Boolean) As String
            Using fs = File.OpenRead(Fichero), h As New HMACSHA256(BitConverter.GetBytes(Clave))
                Dim r = h.ComputeHash(fs)
                Return If(Hexadecimal, Hex(r), Convert.ToBase64String(r))
            End Using
        End Function

        ''' <summary>Splits a subscriber name "SURNAMES, NAME DI=document N=number": the name, the number and the document in hex.</summary>
        Public Shared Sub DescomponerCNsuscriptor(CN As String, ByRef Nombre As String, ByRef NumPersonal As String, ByRef HexCN As String)
            Nombre = Regex.Replace(CN, "\s*(?<!\S)(DI|N)=\S*", "").Trim()
            NumPersonal = ValorCN(CN, "N")
            HexCN = Hex(Encoding.UTF8.GetBytes(ValorCN(CN, "DI")))
        End Sub

        Private Shared Function ValorCN(CN As String, Clave As String) As String
            Dim m = Regex.Match(If(CN, ""), "(?<!\S)" & Clave & "=(\S*)")
            Return If(m.Success, m.Groups(1).Value, "")
        End Function

        Public Shared Function DateToString(Fecha As Date) As String
            Return Fecha.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function StringToDate(Texto As String) As Date
            Return Date.ParseExact(Texto, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
        End Function

#End Region

#Region "Common parts of the formats"

        Friend Shared Function Hex(b As Byte()) As String
            Return BitConverter.ToString(b).Replace("-", "")
        End Function

        Private Shared Function Aleatorio(n As Integer) As Byte()
            Dim b(n - 1) As Byte
            Using r = RandomNumberGenerator.Create()
                r.GetBytes(b)
            End Using
            Return b
        End Function

        ''' <summary>AES-256-CBC of a small buffer, the IV in front of the ciphertext.</summary>
        Private Shared Function Cifrar(Datos As Byte(), Clave As Byte(), Cifra As Boolean) As Byte()
            Using a = Aes.Create()
                a.Key = Clave
                If Cifra Then Return a.IV.Concat(a.CreateEncryptor().TransformFinalBlock(Datos, 0, Datos.Length)).ToArray()
                a.IV = Datos.Take(16).ToArray()
                Return a.CreateDecryptor().TransformFinalBlock(Datos, 16, Datos.Length - 16)
            End Using
        End Function

        ''' <summary>Copies up to n bytes (to the end with Long.MaxValue), reporting progress; returns their SHA-256.</summary>
        Private Shared Function Copiar(Origen As Stream, Destino As Stream, n As Long, Optional Prog As Progreso = Nothing,
                                       Optional Cancelacion As CancellationToken = Nothing) As Byte()
            Using h = SHA256.Create()
                Dim buf(81919) As Byte, hecho As Long = 0
                Do While hecho < n
                    If Cancelacion.IsCancellationRequested Then Throw New TSException("Proceso cancelado", "PROCESO_CANCELADO.USUARIO")
                    Dim l = Origen.Read(buf, 0, CInt(Math.Min(buf.Length, n - hecho)))
                    If l = 0 Then Exit Do
                    h.TransformBlock(buf, 0, l, Nothing, 0)
                    Destino.Write(buf, 0, l)
                    hecho += l
                    If Prog IsNot Nothing AndAlso n < Long.MaxValue Then Prog.Minimo = 0 : Prog.Maximo = n : Prog.Valor = hecho
                Loop
                h.TransformFinalBlock(buf, 0, 0)
                Return h.Hash
            End Using
        End Function

        Private Shared Function Escritor(s As Stream, Magia As String) As BinaryWriter
            Dim bw As New BinaryWriter(s, Encoding.UTF8, True)
            bw.Write(Encoding.ASCII.GetBytes(Magia))
            bw.Write(New Byte(31) {})
            Return bw
        End Function

        ''' <summary>Writes the SHA-256 of all that follows it into the 32 bytes after the magic text.</summary>
        Private Shared Sub Sellar(s As Stream, Magia As String)
            s.Flush()
            s.Position = Magia.Length + 32
            Dim h = Copiar(s, Stream.Null, Long.MaxValue)
            s.Position = Magia.Length
            s.Write(h, 0, h.Length)
            s.Position = s.Length
        End Sub

        Private Shared Function EnMemoria(Magia As String, Escribir As Action(Of BinaryWriter)) As Byte()
            Using ms As New MemoryStream
                Dim bw = Escritor(ms, Magia)
                Escribir(bw)
                bw.Flush()
                Sellar(ms, Magia)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>Checks the magic text and (when Comprobar) the seal; the reader is left on the first field.</summary>
        Private Shared Function Abrir(s As Stream, Magia As String, Optional Comprobar As Boolean = True) As BinaryReader
            Dim br As New BinaryReader(s, Encoding.UTF8, True)
            If Encoding.ASCII.GetString(br.ReadBytes(Magia.Length)) <> Magia Then
                Throw New TSException("El fichero no tiene el formato esperado (" & Magia & ")", "ERROR.FORMATO_INCORRECTO")
            End If
            Dim sello = br.ReadBytes(32)
            If Comprobar AndAlso Not Copiar(s, Stream.Null, Long.MaxValue).SequenceEqual(sello) Then
                Throw New TSException("El fichero está dañado: no coincide su hash", "ERROR.NO_COINCIDE_HASH")
            End If
            s.Position = Magia.Length + 32
            Return br
        End Function

        Private Shared Function EsFormato(Datos As Byte(), Magia As String) As Boolean
            Return Datos IsNot Nothing AndAlso Datos.Length >= Magia.Length + 32 AndAlso Encoding.ASCII.GetString(Datos, 0, Magia.Length) = Magia
        End Function

        Private Shared Sub Escribir(bw As BinaryWriter, ParamArray Textos As String())
            For Each t In Textos
                bw.Write(If(t, ""))
            Next
        End Sub

        Private Shared Sub EscribirTextos(bw As BinaryWriter, Textos As IEnumerable(Of String))
            Dim l = If(Textos, New String() {}).ToList()
            bw.Write(l.Count)
            Escribir(bw, l.ToArray())
        End Sub

        Private Shared Function LeerTextos(br As BinaryReader) As String()
            Return Enumerable.Range(0, br.ReadInt32()).Select(Function(i) br.ReadString()).ToArray()
        End Function

        Private Shared Sub EscribirBytes(bw As BinaryWriter, b As Byte())
            bw.Write(b.Length)
            bw.Write(b)
        End Sub

        Private Shared Function LeerBytes(br As BinaryReader) As Byte()
            Return br.ReadBytes(br.ReadInt32())
        End Function

        Private Shared Function Existe(Fichero As String) As TSException
            Return New TSException("El fichero " & Fichero & " ya existe", "ERROR_COMUN.FICHERO_EXISTENTE")
        End Function

#End Region

    End Class

End Namespace
