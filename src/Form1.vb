Imports System.IO.Pipes

Public Class Form1
    ''' <summary>
    ''' Server end of the pipe named "Boo", used to send status text out. SendPipe writes only after
    ''' a client has connected to it, which happens on the thread started by Programmpipe.
    ''' </summary>
    Public ServerPipe As NamedPipeServerStream
    ''' <summary>
    ''' Client end of the pipe named "Shutdown". Commandpipeconnect reads from it; FormClosing
    ''' closes it.
    ''' </summary>
    Public CommandPipe As NamedPipeClientStream
    ''' <summary>
    ''' First address that DNS returns for the local host name, resolved once when the form is
    ''' constructed. Form1_Load appends it to each connection log entry.
    ''' </summary>
    Dim Ip = System.Net.Dns.GetHostByName(System.Net.Dns.GetHostName).AddressList(0).ToString()
    ''' <summary>
    ''' Pings a fixed host and returns the ping result. If the ping throws, it returns Nothing
    ''' instead of False.
    ''' </summary>
    Private Function Internet()
        Try
            Return My.Computer.Network.Ping("www.google.De")
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Probes a remote path with the FTP SIZE command. A reply means the file exists and gives
    ''' True. Status ActionNotTakenFileUnavailable gives False. Every other failure is rethrown, so
    ''' the callers' try blocks count it as a failed attempt, not as "missing".
    ''' </summary>
    Function CheckIfFtpFileExists(ByVal fileUri As String) As Boolean
        Dim myWebRequest As System.Net.FtpWebRequest
        myWebRequest = System.Net.WebRequest.Create(fileUri)

        myWebRequest.Credentials = New System.Net.NetworkCredential(My.Settings.Benutzer, My.Settings.Passwort)
        myWebRequest.Method = "SIZE"
        Try
            Dim myWebResponse As System.Net.FtpWebResponse = myWebRequest.GetResponse()
            myWebResponse.Close()
        Catch myWebException As System.Net.WebException
            ' Response is Nothing when no FTP reply came back at all, for example when the
            ' connection itself failed. That case falls through to the rethrow.
            Dim FTPResponse As System.Net.FtpWebResponse = myWebException.Response()
            If FTPResponse IsNot Nothing AndAlso System.Net.FtpStatusCode.ActionNotTakenFileUnavailable = FTPResponse.StatusCode Then
                Return False
            End If
            Throw
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Failure counter shared by the Deleted handler and Form1_Load. Each caught exception adds
    ''' one. It is reset to 0 only on the path that leaves the retry loop early, so a value above 0
    ''' after a loop means the loop ran out of attempts.
    ''' </summary>
    Public Fehlversuche As Integer = 0
    ''' <summary>
    ''' Reports a fatal error and always ends the process. It sends "Fehler!" plus the message and
    ''' then "0" over the status pipe, and asks Yes/No. On Yes it starts the management executable
    ''' at a fixed path if that file exists. If anything inside throws, it still exits.
    ''' </summary>
    Sub Fehler(ByVal Fehler As String)
        Try
            SendPipe("Fehler!" & Fehler)
            ' The integer 0 is converted implicitly to the string "0", the same text that
            ' Commandpipeconnect treats as an exit command.
            SendPipe(0)
            Dim message As String = "----------------" & ChrW(10008) + "Fehler beim erstellen der Verbindung!" & ChrW(10008) + "---------------" & vbNewLine & vbNewLine & "Die MyFTPCloud Hintergrundsyncronisierungsdatei konnt aufgrund eines Fehlers die Verbindung zur Cloud nichtmehr herstellen!" & vbNewLine & vbNewLine & "Client Sendet Fehler: " & Fehler & vbNewLine & vbNewLine & "Das kann an folgenden Problemen liegen: " & vbNewLine & vbNewLine & " 1. Der Cloud-Server ist momentan nicht erreichbar!" & vbNewLine & "2. Eine der zu syncronisierenden datein ist ungültig oder fehlerhaft benannt!" & vbNewLine & " 3. Ein Programmfehler ist aufgetreten! " & vbNewLine & vbNewLine & " Willst du nun das Coud Verwaltungssystem öffnen um die Verbindung wieder herzustellen?"
            If MsgBox(message, vbYesNo + vbCritical + vbQuestion, "Verbindungsfehler MyFTPCloud") = vbYes Then
                If My.Computer.FileSystem.FileExists("C:\MyFTP_Cloud\MyFTPCloud.exe") Then
                    Process.Start("C:\MyFTP_Cloud\MyFTPCloud.exe")
                End If
            End If
            Application.Exit()
        Catch ex As Exception
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread started from Form1_Load. It blocks until a client opens "Boo",
    ''' then hands over to Commandpipeconnect, which never returns.
    ''' </summary>
    Private Sub Programmpipe()
        ServerPipe = New NamedPipeServerStream("Boo")
        ServerPipe.WaitForConnection()
        Commandpipeconnect()
    End Sub
    ''' <summary>
    ''' Encodes the text as windows-1256 and writes the raw bytes with no separator, so the reader
    ''' receives consecutive messages as one byte stream. Messages sent before a client connects are
    ''' dropped without error.
    ''' </summary>
    Private Sub SendPipe(ByVal text As String)
        If ServerPipe IsNot Nothing AndAlso ServerPipe.IsConnected Then
            Dim buffer As Byte() = System.Text.Encoding.GetEncoding("windows-1256").GetBytes(text)
            ServerPipe.Write(buffer, 0, buffer.Length)
        End If
    End Sub
    ''' <summary>
    ''' Endless reconnect loop. Each pass blocks until the "Shutdown" pipe exists and accepts the
    ''' connection, then reads chunks until the other end disconnects. A chunk that decodes to
    ''' exactly "0" exits the application.
    ''' </summary>
    Sub Commandpipeconnect()
        While True
            CommandPipe = New NamedPipeClientStream("Shutdown")
            CommandPipe.Connect()

            Do
                ' The upper bound is 1000, so the buffer holds 1001 bytes. A new buffer is
                ' allocated for every read.
                Dim readBuffer(1000) As Byte
                Dim read = CommandPipe.Read(readBuffer, 0, readBuffer.Length)
                If read = 0 Then Exit Do
                ' Trims the array to the bytes actually read, so the comparison with "0" sees only
                ' received data. For example, a read of 1 byte leaves a one-element array.
                ReDim Preserve readBuffer(read - 1)
                If System.Text.Encoding.GetEncoding("windows-1256").GetString(readBuffer) = "0" Then
                    Application.Exit()
                End If
            Loop While CommandPipe.IsConnected

            CommandPipe.Close()
        End While
    End Sub

    ''' <summary>
    ''' On a rename inside the watched tree, it deletes the file at the new local path and then
    ''' deletes the flattened name on the server. It makes up to 101 attempts, ignores every
    ''' exception, and stops after the first attempt that gets through without throwing.
    ''' </summary>
    Private Sub FileSystemWatcher1_Renamed(sender As Object, e As System.IO.RenamedEventArgs) Handles FileSystemWatcher1.Renamed
        For i = 0 To 100
            Try
                If My.Computer.FileSystem.FileExists(e.FullPath) Then
                    My.Computer.FileSystem.DeleteFile(e.FullPath)
                End If
                ' Flattens a local path into a single server file name: it removes the root plus
                ' one separator and turns both slash kinds into "~". For example, with root
                ' C:\Sync, C:\Sync\a\b.txt becomes a~b.txt.
                Dim filename As String = e.FullPath.Remove(0, My.Settings.Pfad.Length + 1).Replace("\", "~").Replace("/", "~")

                If CheckIfFtpFileExists(My.Settings.FTPlink + filename) = True Then
                    Dim request2 As System.Net.FtpWebRequest = System.Net.FtpWebRequest.Create(My.Settings.FTPlink + filename)
                    request2.Method = System.Net.WebRequestMethods.Ftp.DeleteFile
                    request2.Credentials = New System.Net.NetworkCredential(My.Settings.Benutzer, My.Settings.Passwort)
                    Dim response2 As System.Net.FtpWebResponse = request2.GetResponse()
                    response2.Close()
                End If
                Exit For
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Mirrors a local delete on the server. After a successful server delete the loop runs again,
    ''' so it confirms the file is gone before it resets the counter and exits. Exceptions only
    ''' count as attempts.
    ''' </summary>
    Private Sub FileSystemWatcher1_Deleted(sender As Object, e As System.IO.FileSystemEventArgs) Handles FileSystemWatcher1.Deleted
        For i = 0 To 100
            Try
                If My.Computer.FileSystem.FileExists(e.FullPath) Then
                    My.Computer.FileSystem.DeleteFile(e.FullPath)
                End If
                Dim filename As String = e.FullPath.Remove(0, My.Settings.Pfad.Length + 1).Replace("\", "~").Replace("/", "~")

                If CheckIfFtpFileExists(My.Settings.FTPlink + filename) = True Then
                    Dim request2 As System.Net.FtpWebRequest = System.Net.FtpWebRequest.Create(My.Settings.FTPlink + filename)
                    request2.Method = System.Net.WebRequestMethods.Ftp.DeleteFile
                    request2.Credentials = New System.Net.NetworkCredential(My.Settings.Benutzer, My.Settings.Passwort)
                    Dim response2 As System.Net.FtpWebResponse = request2.GetResponse()
                    response2.Close()
                    SendPipe("Info: Lösche Datei: " & filename)
                Else
                    Fehlversuche = 0
                    Exit For
                End If
            Catch ex As Exception
                Fehlversuche = Fehlversuche + 1
            End Try
        Next
        ' Reached with a nonzero counter only when all 101 attempts passed without the confirming
        ' exit.
        If Fehlversuche > 0 Then
            Fehler("File konnte nicht gelöscht werden! Nach 100 Fehlversuchen")
        End If
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If CommandPipe IsNot Nothing Then
            CommandPipe.Close()
        End If
    End Sub

    ''' <summary>
    ''' The form stays invisible: no taskbar entry and zero opacity. Startup order matters. The pipe
    ''' thread starts first. Settings are then filled from the first four lines of the connection
    ''' file; a shorter file throws and ends in Fehler. Next comes the logged login, then the local
    ''' folder is wiped, and finally Sync starts.
    ''' </summary>
    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.ShowInTaskbar = False
        Me.Opacity = 0
        Try
            Dim Pipe = New System.Action(AddressOf Programmpipe)
            ' BeginInvoke runs Programmpipe on a thread-pool thread with EndInvoke as its
            ' callback, so Load is not blocked while it waits for a pipe client.
            Pipe.BeginInvoke(AddressOf Pipe.EndInvoke, Nothing)
            Dim connectionLines = System.IO.File.ReadAllLines("C:\MyFTP_Cloud\Data.Connections")
            My.Settings.Pfad = connectionLines(0)
            My.Settings.Benutzer = connectionLines(1)
            My.Settings.Passwort = connectionLines(2)
            My.Settings.FTPlink = connectionLines(3)
            Try
                SendPipe("Probiere zu verbinden")
            Catch ex As Exception

            End Try
            ' Login with up to 101 attempts. Each attempt downloads the existing log if present,
            ' appends one entry and uploads the whole text back.
            For i = 0 To 100
                Try
                    Dim logLink = My.Settings.FTPlink + "Logs.Connection"
                    Dim logClient As New System.Net.WebClient
                    logClient.Credentials = New System.Net.NetworkCredential(My.Settings.Benutzer, My.Settings.Passwort)
                    Dim logText As String = ""

                    If CheckIfFtpFileExists(logLink) = True Then
                        logText = logClient.DownloadString(logLink)
                    End If

                    ' Each entry is the marker " ###* Connecting", a timestamp down to
                    ' milliseconds, and the local address.
                    logClient.UploadString(logLink, logText + " ###* Connecting " + Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " Ip " + Ip)

                    Fehlversuche = 0
                    Try
                        SendPipe("Erfolgreich verbunden!")
                    Catch ex As Exception

                    End Try
                    Exit For
                Catch ex As Exception
                    Fehlversuche = Fehlversuche + 1
                End Try
            Next
            If Fehlversuche > 0 Then
                Fehler("Fehler beim Verbinden zum Server! Kann Client nicht einloggen!")
            End If
            ' Deletes the local sync folder with all its contents on every start, so the download
            ' pass in Sync rebuilds it from the server. The empty loop spins until the directory
            ' is no longer reported as existing.
            My.Computer.FileSystem.DeleteDirectory(My.Settings.Pfad, FileIO.DeleteDirectoryOption.DeleteAllContents)
            While My.Computer.FileSystem.DirectoryExists(My.Settings.Pfad)
            End While
            ' The folder must exist again before Sync assigns it as the watcher's Path.
            MkDir(My.Settings.Pfad)
            Dim Syncer = New System.Action(AddressOf Sync)
            Syncer.BeginInvoke(AddressOf Syncer.EndInvoke, Nothing)
        Catch ex2 As Exception
            Fehler(ex2.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Started on a thread-pool thread. It enables the watcher for the whole tree, then loops
    ''' forever: upload pass, one-second pause, download pass, one-second pause. An exception that
    ''' escapes a pass goes to Fehler, which exits.
    ''' </summary>
    Private Async Sub Sync()
        FileSystemWatcher1.Path = My.Settings.Pfad
        FileSystemWatcher1.EnableRaisingEvents = True
        FileSystemWatcher1.IncludeSubdirectories = True
        Do Until False
            Try
                Dim dirStructure As New IO.DirectoryInfo(My.Settings.Pfad)
                Try
                    For Each foundFile In dirStructure.EnumerateFiles
                        Try
                            ' For top-level files, only the root is removed and the leading
                            ' separator is kept. For example, C:\Sync\x.txt is checked as the link
                            ' followed by \x.txt.
                            If CheckIfFtpFileExists(My.Settings.FTPlink + foundFile.FullName.Remove(0, My.Settings.Pfad.Length)) = False Then
                                Try
                                    ' The remote name has ü, ö and ä replaced by ue, oe and ae.
                                    ' The local original is then deleted, so on a later download
                                    ' pass the server's transliterated name counts as missing
                                    ' locally and is fetched under that name.
                                    My.Computer.Network.UploadFile(foundFile.FullName, My.Settings.FTPlink + foundFile.FullName.Remove(0, My.Settings.Pfad.Length).Replace("ü", "ue").Replace("ö", "oe").Replace("ä", "ae"), My.Settings.Benutzer, My.Settings.Passwort)
                                    If foundFile.Name.Contains("ü") Or foundFile.Name.Contains("ö") Or foundFile.Name.Contains("ä") Then
                                        My.Computer.FileSystem.DeleteFile(foundFile.FullName)
                                    End If
                                    SendPipe("Info: Lade datei Hoch: " & foundFile.Name)
                                Catch ex As Exception
                                    SendPipe("Fehler!" + ex.Message)
                                    SendPipe(0)
                                End Try
                            End If
                        Catch ex As UnauthorizedAccessException
                            Fehler(ex.Message)
                        End Try
                    Next foundFile
                    ' Files in subfolders, found recursively, use the "~" flattened name from the
                    ' handlers. A failed upload here is fatal via Fehler, while check failures are
                    ' ignored.
                    For Each foundFolder In dirStructure.EnumerateDirectories("*")
                        Try
                            For Each foundFile In foundFolder.EnumerateFiles("*", IO.SearchOption.AllDirectories)
                                Try
                                    Dim filename As String = foundFile.FullName.Remove(0, My.Settings.Pfad.Length + 1).Replace("\", "~").Replace("/", "~")
                                    If CheckIfFtpFileExists(My.Settings.FTPlink + filename) = False Then
                                        Try
                                            My.Computer.Network.UploadFile(foundFile.FullName, My.Settings.FTPlink + filename.Replace("ü", "ue").Replace("ö", "oe").Replace("ä", "ae"), My.Settings.Benutzer, My.Settings.Passwort)
                                            If foundFile.Name.Contains("ü") Or foundFile.Name.Contains("ö") Or foundFile.Name.Contains("ä") Then
                                                My.Computer.FileSystem.DeleteFile(foundFile.FullName)
                                            End If
                                            SendPipe("Info: Lade datei Hoch: " & filename)
                                        Catch ex As Exception
                                            Fehler(ex.Message)
                                        End Try
                                    End If
                                Catch ex As Exception
                                End Try
                            Next foundFile
                        Catch ex As Exception
                        End Try
                    Next foundFolder
                Catch ex As Exception
                End Try
                Await System.Threading.Tasks.Task.Delay(1000)
                Try
                    Dim request1 As System.Net.FtpWebRequest = System.Net.FtpWebRequest.Create(My.Settings.FTPlink)
                    request1.Method = System.Net.WebRequestMethods.Ftp.ListDirectory
                    request1.Credentials = New System.Net.NetworkCredential(My.Settings.Benutzer, My.Settings.Passwort)

                    Dim response1 As System.Net.FtpWebResponse = request1.GetResponse()
                    Using ftpStreamReader As System.IO.StreamReader = New System.IO.StreamReader(response1.GetResponseStream())
                        Do While Not ftpStreamReader.EndOfStream
                            Dim serverFile As String = ftpStreamReader.ReadLine()
                            ' Skips the directory entries "." and ".." and the connection log file
                            ' kept in the same server folder.
                            If serverFile = "." Or serverFile = ".." Or serverFile = "Logs.Connection" Then
                            Else
                                ' Reverses the flattening: a~b.txt maps to a/b.txt under the root.
                                Dim Download As String = serverFile.Replace("~", "/")
                                ' Files that already exist locally are never downloaded again.
                                ' Only missing ones are fetched, and each failed download is
                                ' fatal.
                                If My.Computer.FileSystem.FileExists(My.Settings.Pfad + "\" + Download) Then


                                Else
                                    Try
                                        My.Computer.Network.DownloadFile(My.Settings.FTPlink + serverFile, My.Settings.Pfad + "/" + Download, My.Settings.Benutzer, My.Settings.Passwort)
                                        SendPipe("Info: Lade datei " + serverFile)
                                    Catch ex As Exception
                                        Fehler(ex.Message)
                                    End Try
                                End If
                            End If
                        Loop
                    End Using
                Catch ex As Exception
                    Fehler("Fehler!" + ex.Message)
                End Try
                Await System.Threading.Tasks.Task.Delay(1000)
            Catch ex As Exception
                Fehler(ex.Message)
            End Try
        Loop
    End Sub
End Class
