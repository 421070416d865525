' Stand-in for one member of Visual Basic's run-time library. Mono's My.Computer.Network.DownloadFile
' does not create the destination's folder, as the .NET Framework's does, so a server file "sub~b.txt"
' could not come down into sub/. This one creates the folder and hands on to the library's DownloadFile.
Namespace My
    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property Network As FolderCreatingNetwork = New FolderCreatingNetwork()
    End Class

    Friend Class FolderCreatingNetwork
        Inherits Global.Microsoft.VisualBasic.Devices.Network

        Public Overloads Sub DownloadFile(address As String, destinationFileName As String, userName As String, password As String)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(destinationFileName))
            MyBase.DownloadFile(address, destinationFileName, userName, password)
        End Sub
    End Class
End Namespace
