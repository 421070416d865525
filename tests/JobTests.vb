Imports System.IO
Imports System.IO.Pipes
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Xunit

' Each test starts the built program as a user does, in a fresh working folder, against the FTP server
' of ftp/start.sh, and plays its manager on the pipes "Boo" and "Shutdown".
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test empties the working folder and the server folder, then Start writes the connection
    ''' file, launches the built program under mono and copies everything it writes on the pipe
    ''' "Boo" into Messages from a background thread. Checks then poll through WaitFor, watching
    ''' local files, server files or the collected text, for up to 30 seconds. Received and message
    ''' waits only see text after Start has connected. Dispose kills a program still running.
    ''' </summary>
    Private Const ServerFolder As String = "/srv/myftpcloud/"
    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "myftpcloud-test")
    Private ReadOnly Local As String = Path.Combine(Work, "local")
    Private ReadOnly Messages As New StringBuilder()
    ''' <summary>
    ''' Set only by Start, so it stays Nothing in a test that never launches the program, which
    ''' Dispose checks.
    ''' </summary>
    Private Program As Process

    Public Sub New()
        ' Deleting the whole folder drops the local copy and connection file a previous test left
        ' behind.
        If Directory.Exists(Work) Then Directory.Delete(Work, True)
        Directory.CreateDirectory(Path.Combine(Work, "C:/MyFTP_Cloud"))
        ' Server files are cleared straight through the file system, so the FTP server's root must
        ' be ServerFolder on this machine.
        For Each name In Directory.GetFiles(ServerFolder)
            File.Delete(name)
        Next
    End Sub

    Private Sub PutOnServer(name As String, text As String)
        Using client As New WebClient With {.Credentials = New NetworkCredential("myftpcloud", "myftpcloud")}
            ' Uses the same credentials and address written into the connection file, so the
            ' upload appears in ServerFolder under name.
            client.UploadString("ftp://127.0.0.1:2121/" & name, text)
        End Using
    End Sub

    Private Sub Start(localFolder As String)
        ' The four lines are the local folder, user name, password and server address, in that
        ' order.
        File.WriteAllLines(Path.Combine(Work, "C:/MyFTP_Cloud/Data.Connections"),
                           {localFolder, "myftpcloud", "myftpcloud", "ftp://127.0.0.1:2121/"})
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MyFTPCloudConnection.exe")
        ' The quotes keep a base directory containing spaces as one argument to mono.
        Dim info As New ProcessStartInfo("mono", """" & exe & """") With {.WorkingDirectory = Work, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Program = Process.Start(info)
        Dim boo As New NamedPipeClientStream("Boo")
        ' Waits up to 30 seconds for the program to serve "Boo"; a timeout throws and fails the
        ' test.
        boo.Connect(30000)
        Dim reader As New Thread(
            Sub()
                ' One read may hold several status texts or only part of one, so Received searches
                ' the joined text, never a single read.
                Dim buffer(1000) As Byte
                Dim read = boo.Read(buffer, 0, buffer.Length)
                While read > 0
                    SyncLock Messages
                        Messages.Append(Encoding.GetEncoding("windows-1256").GetString(buffer, 0, read))
                    End SyncLock
                    read = boo.Read(buffer, 0, buffer.Length)
                End While
            End Sub) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Function Received(text As String) As Boolean
        SyncLock Messages
            Return Messages.ToString().Contains(text)
        End SyncLock
    End Function

    Private Sub WaitFor(condition As Func(Of Boolean), what As String)
        ' Polls every 200 ms.
        Dim deadline = DateTime.Now.AddSeconds(30)
        While Not condition() AndAlso DateTime.Now < deadline
            Thread.Sleep(200)
        End While
        ' Checks the condition once more after the deadline, so a late success still passes, and a
        ' failure shows all text received so far.
        Assert.True(condition(), what & ", the manager read: " & Messages.ToString())
    End Sub

    Private Sub StartSynced()
        PutOnServer("synced.txt", "synced")
        Directory.CreateDirectory(Local)
        Start(Local)
        ' The first download marks a known starting state before a test changes anything.
        WaitFor(Function() File.Exists(Path.Combine(Local, "synced.txt")), "synced.txt comes down")
    End Sub

    <Fact>
    Public Sub StartLogsInAndMakesAFreshLocalCopy()
        PutOnServer("Logs.Connection", "earlier")
        PutOnServer("sub~b.txt", "b")
        Directory.CreateDirectory(Local)
        File.WriteAllText(Path.Combine(Local, "leftover.txt"), "old")
        Start(Local)
        WaitFor(Function() File.Exists(Path.Combine(Local, "sub/b.txt")), "sub~b.txt comes down into sub/")
        Assert.False(File.Exists(Path.Combine(Local, "leftover.txt")))
        Assert.False(File.Exists(Path.Combine(Local, "Logs.Connection")))
        ' The old log text stays at the start, so the program must append to the server log.
        Assert.StartsWith("earlier ###* Connecting ", File.ReadAllText(ServerFolder & "Logs.Connection"))
        WaitFor(Function() Received("Erfolgreich verbunden!") AndAlso Received("Info: Lade datei sub~b.txt"), "the manager is told")
    End Sub

    <Fact>
    Public Sub UploadsLocalFilesTheServerLacks()
        StartSynced()
        File.WriteAllText(Path.Combine(Local, "a.txt"), "a")
        Directory.CreateDirectory(Path.Combine(Local, "sub"))
        File.WriteAllText(Path.Combine(Local, "sub/c.txt"), "c")
        File.WriteAllText(Path.Combine(Local, "grün.txt"), "u")
        WaitFor(Function() File.Exists(ServerFolder & "a.txt") AndAlso File.Exists(ServerFolder & "sub~c.txt") AndAlso
                           File.Exists(ServerFolder & "gruen.txt"), "a.txt, sub~c.txt and gruen.txt go up")
        WaitFor(Function() File.Exists(Path.Combine(Local, "gruen.txt")), "gruen.txt comes back")
        ' The umlaut name goes up as gruen.txt, and the local grün.txt is replaced by the
        ' download.
        Assert.False(File.Exists(Path.Combine(Local, "grün.txt")))
        WaitFor(Function() Received("Info: Lade datei Hoch: sub~c.txt"), "the manager is told")
    End Sub

    <Fact>
    Public Sub DeletesOnTheServerWhatIsDeletedLocally()
        StartSynced()
        File.Delete(Path.Combine(Local, "synced.txt"))
        WaitFor(Function() Received("Info: L?sche Datei: synced.txt"), "the manager is told")
        Assert.False(File.Exists(ServerFolder & "synced.txt"))
    End Sub

    <Fact>
    Public Sub RenameDeletesTheNewNameAndTheOldComesBack()
        StartSynced()
        Process.Start("mv", Local & "/synced.txt " & Local & "/renamed.txt").WaitForExit() ' Mono's File.Move links and unlinks
        WaitFor(Function() Not File.Exists(Path.Combine(Local, "renamed.txt")) AndAlso
                           File.Exists(Path.Combine(Local, "synced.txt")), "renamed.txt goes, synced.txt comes back")
        ' After the rename, renamed.txt must exist in neither place, and synced.txt must be back
        ' locally.
        Assert.False(File.Exists(ServerFolder & "renamed.txt"))
    End Sub

    <Fact>
    Public Sub ZeroOnShutdownEndsTheProgram()
        ' This first "Shutdown" server accepts the program's connection and closes without sending
        ' anything. The test then expects the program to connect again rather than exit.
        Using closedWithoutZero As New NamedPipeServerStream("Shutdown")
            StartSynced()
            closedWithoutZero.WaitForConnection()
        End Using
        Using shutdown As New NamedPipeServerStream("Shutdown")
            Assert.True(shutdown.WaitForConnectionAsync().Wait(15000), "the program connects again")
            ' Sends the single byte 48, the character "0", which must end the program within 15
            ' seconds.
            shutdown.Write({AscW("0"c)}, 0, 1)
            Assert.True(Program.WaitForExit(15000))
        End Using
    End Sub

    <Fact>
    Public Sub MissingLocalFolderSendsTheError()
        Dim missing = Path.Combine(Work, "missing")
        Start(missing)
        ' The error text and the closing "0" must arrive as one unbroken run of text.
        WaitFor(Function() Received("Fehler!Could not find directory '" & missing & "'.0"), "the manager reads the error, then 0")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Program IsNot Nothing AndAlso Not Program.HasExited Then
            Program.Kill()
            ' Waiting for exit lets the next test's constructor delete the folders and reuse the
            ' pipe names.
            Program.WaitForExit()
        End If
    End Sub
End Class
