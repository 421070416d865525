' Stand-in for the manager program MyFTPCloud.exe, which is not part of this repository.
' It connects to the pipe "Boo" and prints each status message of MyFTPCloud Connection,
' serves the pipe "Shutdown" and sends each line typed on its standard input ("0" ends the client).
Imports System.IO.Pipes
Imports System.Text

Module Program
    Private ReadOnly Ansi As Encoding = Encoding.GetEncoding("windows-1256")

    Sub Main()
        Dim shutdown As New Threading.Thread(AddressOf ServeShutdown) With {.IsBackground = True}
        shutdown.Start()
        Using boo As New NamedPipeClientStream("Boo")
            boo.Connect()
            Dim buffer(1000) As Byte
            Dim read = boo.Read(buffer, 0, buffer.Length)
            While read > 0
                Console.WriteLine(Ansi.GetString(buffer, 0, read))
                read = boo.Read(buffer, 0, buffer.Length)
            End While
        End Using
    End Sub

    Private Sub ServeShutdown()
        Using pipe As New NamedPipeServerStream("Shutdown")
            pipe.WaitForConnection()
            Dim line = Console.ReadLine()
            While line IsNot Nothing
                Dim bytes = Ansi.GetBytes(line)
                pipe.Write(bytes, 0, bytes.Length)
                pipe.Flush()
                line = Console.ReadLine()
            End While
        End Using
    End Sub
End Module
