' Stand-in for the zip library tsZIP: adding a file to a zip archive with progress reports, over System.IO.Compression.
Imports System.IO
Imports System.IO.Compression
Imports ComponentAce.Compression.Archiver

Namespace tsZIP

    Public Class zip

        ''' <summary>Progress report: percent done, time spent and time still expected, operation, phase; setting cancel stops the operation.</summary>
        Public Delegate Sub ProgresoDelegate(sender As Object, progress As Double, timeElapsed As TimeSpan, timeLeft As TimeSpan, operation As ProcessOperation, progressPhase As ProgressPhase, ByRef cancel As Boolean)

        ''' <summary>
        ''' Adds the file to the zip (created if missing) as the entry NombreEnZip, replacing an entry
        ''' of that name, and reports the progress to Progreso. When Progreso cancels, the entry is
        ''' left out of the zip.
        ''' </summary>
        Public Shared Sub AñadeAZip(FicheroZip As String, Fichero As String, NombreEnZip As String, Progreso As ProgresoDelegate)
            Dim Reloj As Stopwatch = Stopwatch.StartNew
            Dim Cancelar As Boolean = False
            Using Archivo As ZipArchive = ZipFile.Open(FicheroZip, ZipArchiveMode.Update)
                Dim Informa = Sub(Porcentaje As Double, Fase As ProgressPhase)
                                  Dim Restante As TimeSpan = If(Porcentaje > 0, TimeSpan.FromTicks(CLng(Reloj.Elapsed.Ticks * (100 - Porcentaje) / Porcentaje)), TimeSpan.Zero)
                                  Progreso(Archivo, Porcentaje, Reloj.Elapsed, Restante, ProcessOperation.Add, Fase, Cancelar)
                              End Sub
                Dim Anterior As ZipArchiveEntry = Archivo.GetEntry(NombreEnZip)
                If Anterior IsNot Nothing Then Anterior.Delete()
                Dim Entrada As ZipArchiveEntry = Archivo.CreateEntry(NombreEnZip)
                Informa(0, ProgressPhase.Start)
                If Not Cancelar Then
                    Using Origen As FileStream = File.OpenRead(Fichero), Destino As Stream = Entrada.Open
                        Dim Buffer(81919) As Byte
                        Dim Leidos As Integer = Origen.Read(Buffer, 0, Buffer.Length)
                        While Leidos > 0 AndAlso Not Cancelar
                            Destino.Write(Buffer, 0, Leidos)
                            Informa(If(Origen.Length = 0, 100, Origen.Position * 100 / Origen.Length), ProgressPhase.Process)
                            Leidos = Origen.Read(Buffer, 0, Buffer.Length)
                        End While
                    End Using
                End If
                If Cancelar Then
                    Entrada.Delete()
                Else
                    Informa(100, ProgressPhase.End)
                End If
            End Using
        End Sub

    End Class

End Namespace
