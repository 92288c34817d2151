Option Strict Off
Imports System.IO
Imports System.Threading
Imports Enterprise.Tests
Imports JalreTia
Imports Xunit

' Part 046, file scheduler: the files of the exchange folder matching StringOption0 are sent by mail, FTP or
' WebDAV to servers on this machine, and each sent file is moved into <folder>\ARCHIVE.
Public Class Part046Tests

    Private Const SmtpPort As Integer = 40460, FtpPort As Integer = 40461, DavPort As Integer = 40462

    Private Shared Function NewServer(via As Interfaces, folder As String) As DeviceServer
        TestHost.NewDatabase()
        Dim s As DeviceServer = TestHost.Plugin("WarehouseProFileScheduler.dll", "WarehousePro File Scheduler")
        Dim e As Text.Encoding = Text.Encoding.GetEncoding(1251)
        s.ServerEncoding = e.EncodingName & " (" & e.HeaderName & ", " & e.CodePage & ")"
        s.Interface = via
        s.StartTypeSendData = StartTypes.WithServerStart
        s.GlobalExchangeFolder = folder
        s.StringOption0 = "*.txt"
        s.UserLogin = "user"
        s.UserPassword = "secret"
        Return s
    End Function

    ' A new folder holding a.txt, b.txt and c.log.
    Private Shared Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "p046" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "a.txt"), "alpha")
        File.WriteAllText(Path.Combine(dir, "b.txt"), "beta")
        File.WriteAllText(Path.Combine(dir, "c.log"), "log")
        Return dir
    End Function

    ' Starts "python3 <args>" and waits until it listens on port.
    Private Shared Function Listen(args As String, port As Integer) As Process
        Dim p = Process.Start(New ProcessStartInfo("/usr/bin/python3", args) With {.UseShellExecute = False})
        Dim until = DateTime.Now.AddSeconds(20)
        While DateTime.Now < until
            Try
                Using c As New System.Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Return p
            Catch ex As System.Net.Sockets.SocketException
                Thread.Sleep(100)
            End Try
        End While
        Return p
    End Function

    Private Shared Sub Stop_(p As Process)
        p.Kill()
        p.WaitForExit()
    End Sub

    Private Shared Sub AssertSentAndArchived(dir As String)
        Assert.Equal({"c.log"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).ToArray())
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(dir, "ARCHIVE", "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(dir, "ARCHIVE", "b.txt")))
    End Sub

    ' Points the WebDAV service the part calls at the stand-in (the settings GlobalData keeps), runs action, restores them.
    ' The action runs without the thread's synchronization context: with it, Mono's HTTP client, asked for credentials,
    ' at times waits for ever in closing the request stream (it waits for work posted to the thread it blocks).
    Private Shared Sub WithDav(folder As String, action As Action)
        Dim context = SynchronizationContext.Current
        SynchronizationContext.SetSynchronizationContext(Nothing)
        GlobalData.UpdateProperty("FileSchedulerYandexDiskAddress", "http://127.0.0.1/")
        GlobalData.UpdateProperty("FileSchedulerYandexDiskPort", DavPort.ToString())
        Dim script = Path.Combine(TestHost.Out, "..", "stubs", "WebDavServer", "webdav_server.py")
        Dim dav = Listen("""" & script & """ " & DavPort & " """ & folder & """ user secret", DavPort)
        Try
            action()
        Finally
            SynchronizationContext.SetSynchronizationContext(context)
            Stop_(dav)
            GlobalData.Config.AppSettings.Settings.Remove("FileSchedulerYandexDiskAddress")
            GlobalData.Config.AppSettings.Settings.Remove("FileSchedulerYandexDiskPort")
            GlobalData.Config.Save()
        End Try
    End Sub

    <Fact>
    Public Sub MailSendsTheMatchingFilesAsAttachmentsOfOneMessage()
        Dim dir = NewFolder(), box = Path.Combine(dir, "..", Path.GetFileName(dir) & "box")
        Dim smtp = Listen("-m aiosmtpd -n -l 127.0.0.1:" & SmtpPort & " -c aiosmtpd.handlers.Mailbox """ & box & """", SmtpPort)
        Try
            Dim s = NewServer(Interfaces.SMTP, dir)
            s.HTTPAddress = "127.0.0.1"
            s.HTTPPort = SmtpPort
            s.MailFrom = "scheduler@example.org"
            s.MailTo = "office@example.org"
            s.StartWorking()
            Assert.False(s.Started)
        Finally
            Stop_(smtp)
        End Try
        Dim message = File.ReadAllText(Directory.GetFiles(Path.Combine(box, "new")).Single())
        Assert.Contains("Subject: Send from file scheduler - " & Now.ToString("dd.MM.yyyy"), message)
        Assert.Contains("To: office@example.org", message)
        Assert.Contains("name=a.txt", message)
        Assert.Contains("name=b.txt", message)
        Assert.DoesNotContain("c.log", message)
        AssertSentAndArchived(dir)
    End Sub

    <Fact>
    Public Sub FtpUploadsEachFile()
        Dim dir = NewFolder(), remote = Path.Combine(Path.GetTempPath(), Path.GetFileName(dir) & "ftp")
        Directory.CreateDirectory(remote)
        Dim ftp = Listen("-m pyftpdlib -i 127.0.0.1 -p " & FtpPort & " -w -d """ & remote & """ -u user -P secret", FtpPort)
        Try
            Dim s = NewServer(Interfaces.FTP, dir)
            s.FTPServerAddress = "127.0.0.1:" & FtpPort
            s.StartWorking()
        Finally
            Stop_(ftp)
        End Try
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(remote, "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(remote, "b.txt")))
        AssertSentAndArchived(dir)
    End Sub

    <Fact>
    Public Sub WebDavPutsEachFile()
        Dim dir = NewFolder(), remote = Path.Combine(Path.GetTempPath(), Path.GetFileName(dir) & "dav")
        Directory.CreateDirectory(remote)
        Dim s = NewServer(Interfaces.YandexDisk, dir)
        WithDav(remote, Sub() s.StartWorking())
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(remote, "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(remote, "b.txt")))
        Assert.Contains(s.ServerMessage, {Path.Combine(dir, "a.txt"), Path.Combine(dir, "b.txt")})   ' the last file sent
        AssertSentAndArchived(dir)
    End Sub

    <Fact>
    Public Sub ARefusedWebDavLoginKeepsTheFilesAndStops()
        Dim dir = NewFolder(), remote = Path.Combine(Path.GetTempPath(), Path.GetFileName(dir) & "dav")
        Directory.CreateDirectory(remote)
        Dim s = NewServer(Interfaces.YandexDisk, dir)
        s.UserPassword = "wrong"
        WithDav(remote, Sub() s.StartWorking())
        Assert.False(s.Started)
        Assert.Contains("401", s.ServerMessage)
        Assert.Empty(Directory.GetFiles(remote))
        Assert.Equal(3, Directory.GetFiles(dir).Length)
    End Sub

    ' No server at the address: the run stops with the connection's error, waiting on no message box, and keeps the files.
    <Fact>
    Public Sub AnUnreachableWebDavServerStopsTheRunWithItsError()
        Dim dir = NewFolder()
        Dim s = NewServer(Interfaces.YandexDisk, dir)
        Dim seen As List(Of String) = Nothing
        WithDav(dir, Sub()
                         GlobalData.UpdateProperty("FileSchedulerYandexDiskPort", (DavPort + 1).ToString())
                         seen = TestHost.Answer(Windows.Forms.DialogResult.OK, Sub() s.StartWorking())
                     End Sub)
        Assert.Empty(seen)
        Assert.False(s.Started)
        Assert.Contains("attempting to connect", s.ServerMessage)
        Assert.Equal(3, Directory.GetFiles(dir).Length)
    End Sub

    <Fact>
    Public Sub CycleSendsWhatArrivesOnTheShownInterval()
        Dim dir = NewFolder(), remote = Path.Combine(Path.GetTempPath(), Path.GetFileName(dir) & "dav")
        Directory.CreateDirectory(remote)
        Dim s = NewServer(Interfaces.YandexDisk, dir)
        s.StartTypeSendData = StartTypes.Cycle
        s.SendDataInterval = 2
        s.GetDataInterval = 9
        WithDav(remote,
            Sub()
                s.StartWorking()
                Dim timer = CType(s.GetType().GetField("_myTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(s), Timers.Timer)
                Assert.Equal(120000.0, timer.Interval)
                timer.Interval = 300
                Dim until = DateTime.Now.AddSeconds(10)
                While Not File.Exists(Path.Combine(remote, "b.txt")) AndAlso DateTime.Now < until
                    Thread.Sleep(100)
                End While
                File.WriteAllText(Path.Combine(dir, "d.txt"), "delta")
                until = DateTime.Now.AddSeconds(10)
                While Not File.Exists(Path.Combine(dir, "ARCHIVE", "d.txt")) AndAlso DateTime.Now < until
                    Thread.Sleep(100)
                End While
                Assert.True(s.Started)
                s.StopWorking()
            End Sub)
        Assert.Equal("delta", File.ReadAllText(Path.Combine(remote, "d.txt")))
    End Sub
End Class
