' Stand-in for the maker's utility library tsl5: its hashing and random-text helpers (namespace tsl5.crypt).
Imports System.Security.Cryptography
Imports System.Text

Namespace tsl5.crypt

    Public Module Cifrado

        ''' <summary>The SHA-1 of the text's UTF-8 bytes, as 40 lower-case hex digits.</summary>
        Public Function SHA1(Texto As String) As String
            Using h As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create
                Return String.Concat(h.ComputeHash(Encoding.UTF8.GetBytes(Texto)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>A random text of letters and digits, between LongitudMinima and LongitudMaxima characters long, drawn from the cryptographic generator.</summary>
        Public Function RandomString(LongitudMinima As Integer, LongitudMaxima As Integer) As String
            Const Caracteres As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
            Using rng As New RNGCryptoServiceProvider
                Dim Aleatorio = Function(Tope As Integer) As Integer
                                    Dim b(3) As Byte
                                    rng.GetBytes(b)
                                    Return CInt(BitConverter.ToUInt32(b, 0) Mod CUInt(Tope))
                                End Function
                Dim Longitud As Integer = LongitudMinima + Aleatorio(LongitudMaxima - LongitudMinima + 1)
                Dim sb As New StringBuilder
                For i As Integer = 1 To Longitud
                    sb.Append(Caracteres(Aleatorio(Caracteres.Length)))
                Next
                Return sb.ToString
            End Using
        End Function

    End Module

End Namespace
