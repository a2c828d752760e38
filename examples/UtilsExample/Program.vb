Imports System.IO
Imports System.Threading
Imports TalvoMex.Utils

''' <summary>
''' Prints the CRC32 of each file named on the command line, computed on the thread pool.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: UtilsExample <file> [<file> ...]")
            Return 1
        End If
        ' A file that fails to open would get no callback, and the wait below would not end.
        For Each path As String In args
            If Not File.Exists(path) Then
                Console.Error.WriteLine("no such file: {0}", path)
                Return 1
            End If
        Next

        Using pending As New CountdownEvent(args.Length)
            For Each path As String In args
                AsyncHelper.InvokeFunctionAsync(Of UInteger, String)(AddressOf ComputeCrc, path, _
                    Sub(crc As UInteger)
                        Console.WriteLine("{0:X8}  {1}", crc, path)
                        pending.Signal()
                    End Sub)
            Next
            pending.Wait()
        End Using
        Return 0
    End Function

    Private Function ComputeCrc(ByVal path As String) As UInteger
        Using s As FileStream = File.OpenRead(path)
            Return BitConverter.ToUInt32(New CRC32().ComputeHash(s), 0)
        End Using
    End Function

End Module
