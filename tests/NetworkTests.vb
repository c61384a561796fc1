Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GTransmission
Imports Xunit

''' <summary>
''' A Debian server on 127.0.0.1 at a free port, run by /usr/bin/python3 for the tests of one class
''' and stopped on Dispose. Args gets {0} = port and {1} = folder; Log holds what the server wrote.
''' </summary>
Public MustInherit Class NetworkServer
    Implements IDisposable
    ''' <summary>
    ''' The port is picked once in the constructor and formatted into the server arguments as {0};
    ''' the test configs build their host strings from it.
    ''' </summary>
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Each instance gets its own temp path from the first eight hex digits of a new GUID, so two
    ''' fixtures never share a root. Dispose deletes the folder whether the constructor or the
    ''' server created it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "gtsrv-" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly mProc As Process
    ''' <summary>
    ''' Stderr lines arrive on a reader thread, so every access to this builder is taken under a
    ''' SyncLock on it.
    ''' </summary>
    Private ReadOnly mLog As New Text.StringBuilder

    ''' <summary>
    ''' createFolder is True when the server needs its root to exist before it starts; the SMTP
    ''' fixture passes False and leaves the folder to the server.
    ''' </summary>
    Protected Sub New(ByVal args As String, ByVal createFolder As Boolean)
        If createFolder Then Directory.CreateDirectory(Folder)
        ' Binding port 0 lets the OS choose a free loopback port. The listener is stopped at once
        ' so that the child process can bind that same port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        ' The argument template gets {0} = Port and {1} = Folder. Both streams are redirected so
        ' the asynchronous readers below can drain them.
        Dim psi As New ProcessStartInfo("/usr/bin/python3", String.Format(args, Port, Folder)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        mProc = Process.Start(psi)
        ' The handler is attached before BeginErrorReadLine so that no early line is lost. Only
        ' stderr is kept, and the active-mode FTP test reads the server's command log from it.
        AddHandler mProc.ErrorDataReceived, Sub(s, e)
                                                SyncLock mLog
                                                    mLog.AppendLine(e.Data)
                                                End SyncLock
                                            End Sub
        ' Standard output is read only to keep the redirected pipe drained; its lines are not
        ' stored.
        mProc.BeginOutputReadLine()
        mProc.BeginErrorReadLine()
        ' A successful TCP connect is taken as proof that the server listens. The loop polls every
        ' 100 ms for up to 15 seconds.
        Dim until As Date = Now.AddSeconds(15)
        Do
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException
                ' The wait stops when the deadline passes or the process has already exited. A
                ' constructor that throws leaves no object to dispose, so Dispose runs here first
                ' to kill the process and remove the folder.
                If Now > until OrElse mProc.HasExited Then Dispose() : Throw New Exception("Server did not start: " & args)
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Returns a snapshot of the log. A test can record its Length before an action and read only
    ''' the Substring written after it.
    ''' </summary>
    Public ReadOnly Property Log As String
        Get
            SyncLock mLog
                Return mLog.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The process is killed only if it is still alive. The wait of up to 5 seconds gives it time
    ''' to let go of its files before the recursive delete of Folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mProc.HasExited Then mProc.Kill()
        mProc.WaitForExit(5000)
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' Runs pyftpdlib on loopback with write permission, serves Folder as its root, and has one
''' account. The debug flag makes it log each received command to stderr.
''' </summary>
Public Class NetworkFtpServer
    Inherits NetworkServer
    Public Sub New()
        ' The account "desk" with password "pw" matches what Config sets when ftp is True.
        MyBase.New("-m pyftpdlib -i 127.0.0.1 -p {0} -w -d {1} -u desk -P pw -D", True)
    End Sub
End Class

''' <summary>SMTP sink: each message arrives as one file in Folder\new (a maildir).</summary>
Public Class NetworkSmtpServer
    Inherits NetworkServer
    Public Sub New()
        ' Runs aiosmtpd on loopback with its Mailbox handler, which receives Folder as the maildir
        ' path.
        MyBase.New("-m aiosmtpd -n -l 127.0.0.1:{0} -c aiosmtpd.handlers.Mailbox {1}", False)
    End Sub
End Class

''' <summary>Helpers of the network tests: files, models, configs and remote work folders.</summary>
Public MustInherit Class NetworkBase
    Protected Shared Function Inst() As TestInstall
        Return TestInstall.Current
    End Function

    ''' <summary>Writes a file (and its folder) under the root.</summary>
    Protected Shared Function Put(ByVal root As String, ByVal rel As String, Optional ByVal text As String = "x") As String
        ' Backslashes in the relative path become '/', so the Windows-style paths the tests write
        ' also resolve on a '/' file system. The parent folder is created first, and the full path
        ' is returned.
        Dim f As String = Path.Combine(root, rel.Replace("\", "/"))
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.WriteAllText(f, text)
        Return f
    End Function

    ''' <summary>
    ''' Uses the same path translation as Put, so a path written with Put can be checked here.
    ''' </summary>
    Protected Shared Function Has(ByVal root As String, ByVal rel As String) As Boolean
        Return File.Exists(Path.Combine(root, rel.Replace("\", "/")))
    End Function

    Protected Shared Function Text(ByVal root As String, ByVal rel As String) As String
        Return File.ReadAllText(Path.Combine(root, rel.Replace("\", "/")))
    End Function

    ''' <summary>A model file G7Path\Model\DataTransfer\code.ini, loaded as the host does.</summary>
    Protected Shared Function Model(ByVal code As String, ByVal header As String, ByVal ParamArray files() As String) As GTransmissionModel
        ' The header string uses ';' as a line separator, so "Direction=1;UseValidation=1" becomes
        ' two lines under [Header]. Each files argument becomes one "file=" line under [Files]. An
        ' empty header leaves a blank line.
        File.WriteAllText(Inst.P("G7", "Model", "DataTransfer", code & ".ini"),
            "[Header]" & vbLf & "Code=" & code & vbLf & header.Replace(";", vbLf) & vbLf & "[Files]" & vbLf & String.Join(vbLf, files.Select(Function(f) "file=" & f)) & vbLf)
        ' The model is loaded for company "C1", the same company that Config and Desk use.
        Dim m = GTransmissionModel.GetTransmissionModelByCode(code, "C1")
        Assert.NotNull(m)
        Return m
    End Function

    ''' <summary>
    ''' The config is always for company C1 and cash desk "02". networkPath is a share folder,
    ''' "host:port" for FTP, or a recipient address for mail, depending on current.
    ''' </summary>
    Protected Shared Function Config(ByVal networkPath As String, Optional ByVal current As GDeclaration.ECurrentTransmission = GDeclaration.ECurrentTransmission.ECTNetwork,
                           Optional ByVal ftp As Boolean = False, Optional ByVal password As String = "pw") As GTransmissionConfig
        Dim tc As New GTransmissionConfig
        tc.CompanyCode.Value = "C1"
        tc.CashDeskCode.Value = "02"
        tc.NetworkPath.Value = networkPath
        tc.Current = current
        tc.UseFTP.Value = ftp
        ' The FTP user is always "desk". Passing any password other than "pw" makes the FTP
        ' server's login fail.
        If ftp Then tc.UserModem.Value = "desk" : tc.Password.Value = password
        Return tc
    End Function

    ''' <summary>
    ''' The label "Desk 1" is what the mail test expects to find in the message subject.
    ''' </summary>
    Protected Shared Function Desk() As GData.GCashDesk
        Dim cd As New GData.GCashDesk
        cd.CompanyCode.Value = "C1"
        cd.Code.Value = "01"
        cd.Label.Value = "Desk 1"
        Return cd
    End Function

    ''' <summary>A fresh folder standing for the remote cash desk's share.</summary>
    Protected Shared Function Share(ByVal name As String) As String
        ' The folder is deleted and created again, so files written to it by an earlier test
        ' cannot reach this one.
        Dim d As String = Inst.P("Remote", name)
        If Directory.Exists(d) Then Directory.Delete(d, True)
        Directory.CreateDirectory(d)
        Return d
    End Function

    Protected Shared Function Select_(ByVal tc As GTransmissionConfig) As GTransNet
        ' SelectDestination must succeed before any transfer call. The returned object is the
        ' shared TransNet of TestInstall.GT, so the most recent selection is the one that applies.
        Assert.True(TestInstall.GT.TransNet.SelectDestination(tc, Desk()))
        Return TestInstall.GT.TransNet
    End Function

    ''' <summary>The #GD archive and manifest of GPATH\<dir>\*.db, made by PrepareIndirect.</summary>
    Protected Shared Function PreparedGD(ByVal dir As String) As GTransmissionModel
        ' DataInfo is emptied and given one row, so the last-update date that PrepareIndirect
        ' writes into the manifest is known.
        Inst.GData("DELETE FROM DataInfo")
        Inst.GData("INSERT INTO DataInfo (LastUpdateDate) VALUES (@p0)", #2024-05-06 07:08:09#)
        Put(Inst.P("Data"), dir & "\g.db", "gee")
        Dim m = Model("#GD", "Direction=1", "GPATH\" & dir & "\*.db")
        ' PrepareIndirect builds the archive and manifest in the local Data\Worktrans folder.
        ' SameWorktrans later compares the remote copies against that folder.
        Assert.True(m.PrepareIndirect())
        Return m
    End Function

    ''' <summary>The remote work folder holds the local archive and manifest, and no .temp file.</summary>
    Protected Shared Sub SameWorktrans(ByVal remote As String)
        ' The remote archive and manifest must match the local ones byte for byte.
        For Each f In {"#GD.g7data", "#GD.g7data.manifest"}
            Assert.Equal(File.ReadAllBytes(Inst.P("Data", "Worktrans", f)), File.ReadAllBytes(Path.Combine(remote, "Worktrans", f)))
        Next
        Assert.Empty(Directory.GetFiles(Path.Combine(remote, "Worktrans"), "*.temp"))
    End Sub

    ''' <summary>A remote #GD archive (season comment, one entry holding "AB") and its manifest.</summary>
    Protected Shared Sub RemoteGD(ByVal remote As String, ByVal entry As String, ByVal updated As Date)
        Directory.CreateDirectory(Path.Combine(remote, "Worktrans"))
        ' The zip comment carries TestInstall.Season, and the archive has one entry whose path is
        ' the entry argument.
        Using zs As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(Path.Combine(remote, "Worktrans", "#GD.g7data")))
            zs.SetComment(TestInstall.Season)
            zs.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(entry))
            zs.Write({65, 66}, 0, 2)
        End Using
        ' The manifest date is what CheckReceive compares with the local DataInfo date. The test
        ' passes an equal date to get NothingToDo and a later one to get Pending.
        Dim man As New GManifest With {.LastUpdateDate = updated, .SeasonCode = TestInstall.Season}
        Assert.True(man.Save(Path.Combine(remote, "Worktrans", "#GD.g7data.manifest")))
    End Sub
End Class

Public Class NetworkShareTests
    Inherits NetworkBase

    <Fact>
    Public Sub TestSeasonReadsTheRemoteSiteSeasonAndRefusesAnother()
        ' A second install with the same season stands in for the remote site, and its Data folder
        ' serves as the network path.
        Dim other As New TestInstall(TestInstall.Season, True)
        Dim tn = Select_(Config(other.P("Data")))
        Assert.True(tn.TestSeason())

        ' A GSeason.ini with a code different from the active season makes TestSeason refuse the
        ' remote site.
        Put(other.P("Data"), "INI\GSeason.ini", "[Season]" & vbLf & "Code=S23" & vbLf)
        Assert.False(tn.TestSeason())
        Assert.Equal("The remote season is not the active season", TestInstall.GT.Error.Message)

        ' With the remote GSeason.ini removed, the result follows the argument alone: True passes
        ' and False fails.
        File.Delete(other.P("Data", "INI", "GSeason.ini"))
        Assert.True(tn.TestSeason(True))
        Assert.False(tn.TestSeason(False))
    End Sub

    <Fact>
    Public Sub TestPathNotEqualGPathRefusesTheLocalDataFolder()
        Dim tn = Select_(Config(Inst.P("Data")))
        Assert.False(tn.TestPathNotEqualGPath())
        Assert.Equal("The destination is the local data folder", TestInstall.GT.Error.Message)

        ' This reselects the same shared TransNet, so tn now points at the new share without being
        ' fetched again.
        Select_(Config(Share("other")))
        Assert.True(tn.TestPathNotEqualGPath())
        Assert.Empty(Directory.GetFiles(Inst.P("Data"), "TT*.txt"))
    End Sub

    <Fact>
    Public Sub SendNetworkCopiesToTheShareRemovesTheLdbAndBacksUp()
        Dim remote = Share("send")
        Dim data = Inst.P("Data")
        Put(data, "NS\Out\a.txt", "alpha")
        Put(data, "NS\Out\b.txt", "beta")
        Put(data, "NS\Out\Base.mdb", "db")
        Put(remote, "NS\Db\Base.LDB", "lock")
        ' The first line copies *.txt files to NS\New\Txt with a local backup. The second line
        ' sends Base.mdb to NS\Db with delete.
        Dim m = Model("NETS", "", "GPATH\NS\Out\*.txt dest=GPATH\NS\New\Txt backup=GPATH\NS\Bak\", "GPATH\NS\Out\Base.mdb dest=GPATH\NS\Db delete")
        Select_(Config(remote))

        ' SearchLocalFiles runs before SendNetwork in every send test here.
        Assert.True(m.SearchLocalFiles())
        Assert.True(m.SendNetwork())
        Assert.Equal("alpha", Text(remote, "NS\New\Txt\a.txt"))
        Assert.Equal("beta", Text(remote, "NS\New\Txt\b.txt"))
        Assert.Equal("db", Text(remote, "NS\Db\Base.mdb"))
        ' Sending the .mdb also removes the remote Base.LDB that sits beside it.
        Assert.False(Has(remote, "NS\Db\Base.LDB"))
        ' The backup option leaves a.txt only in the local backup folder; the original under
        ' NS\Out is gone.
        Assert.Equal("alpha", Text(data, "NS\Bak\a.txt"))
        Assert.False(Has(data, "NS\Out\a.txt"))
        Assert.False(Has(data, "NS\Out\Base.mdb"))
    End Sub

    <Fact>
    Public Sub ReceiveNetworkDirectWritesUnderGPath()
        Dim remote = Share("recv")
        Put(remote, "NR\Out\x.txt", "ex")
        Put(remote, "NR\Out\y.txt", "why")
        Put(remote, "NR\Out\z.dat", "zed")
        ' SecureReceiveNetwork=0 selects direct receive, and the *.txt pattern keeps z.dat out of
        ' the transfer.
        Dim m = Model("NETR", "SecureReceiveNetwork=0", "GPATH\NR\Out\*.txt dest=GPATH\NR\In")
        Select_(Config(remote))

        Assert.True(m.ReceiveNetwork(True))
        Assert.Equal("ex", Text(Inst.P("Data"), "NR\In\x.txt"))
        Assert.Equal("why", Text(Inst.P("Data"), "NR\In\y.txt"))
        Assert.False(Has(Inst.P("Data"), "NR\In\z.dat"))
    End Sub

    <Fact>
    Public Sub ReceiveNetworkSecureStagesUnderTempThenCopiesOverTheRoots()
        Dim remote = Share("secure")
        Put(remote, "NQ\Out\q.txt", "queue")
        Put(remote, "NQ\Shared.txt", "shared")
        ' With no SecureReceiveNetwork line in the header, this model receives through a staging
        ' area. The GSHAREDPATH line maps the remote root to the local Shared folder.
        Dim m = Model("NETQ", "", "GPATH\NQ\Out\q.txt dest=GPATH\NQ\In", "GSHAREDPATH\NQ\Shared.txt dest=GSHAREDPATH\NQ")
        Select_(Config(remote))

        Assert.True(m.ReceiveNetwork(True))
        Assert.Equal("queue", Text(Inst.P("Data"), "NQ\In\q.txt"))
        Assert.Equal("shared", Text(Inst.P("Shared"), "NQ\Shared.txt"))
        ' The staged copy stays under Temp, using its GPATH-relative path, after it has been
        ' copied over the local root.
        Assert.True(Has(Inst.P("Temp"), "GPATH\NQ\In\q.txt"))
    End Sub

    <Fact>
    Public Sub SendNetworkIndirectPutsArchiveAndManifestOnTheShare()
        Dim remote = Share("indirect")
        ' A stale manifest already on the share must be overwritten; SameWorktrans then proves
        ' that it was replaced.
        Put(remote, "Worktrans\#GD.g7data.manifest", "old")
        Dim m = PreparedGD("NI")
        Select_(Config(remote))
        Assert.True(m.SendNetworkIndirect())
        SameWorktrans(remote)
    End Sub

    <Fact>
    Public Sub CheckReceiveFetchesANewerArchiveOnly()
        Dim remote = Share("check")
        Inst.GData("DELETE FROM DataInfo")
        ' The local last-update date is set one month before the remote manifest date, so the
        ' first CheckReceive finds newer data.
        Inst.GData("INSERT INTO DataInfo (LastUpdateDate) VALUES (@p0)", #2024-01-01 08:00:00#)
        RemoteGD(remote, "GPATH/NC/c.txt", #2024-02-01 08:00:00#)
        Dim m = Model("#GD", "Direction=1", "GPATH\NC\*.txt")
        Select_(Config(remote))
        Dim local = Inst.P("Data", "Worktrans", "#GD.g7data")

        ' Pending means the remote archive and its manifest were copied into the local Worktrans
        ' folder.
        Assert.Equal(GTransmissionModel.CheckReceiveStatus.Pending, m.CheckReceive())
        Assert.Equal(File.ReadAllBytes(Path.Combine(remote, "Worktrans", "#GD.g7data")), File.ReadAllBytes(local))
        Assert.True(File.Exists(local & ".manifest"))

        ' The rewritten manifest now carries the same date as the local DataInfo. CheckReceive
        ' reports NothingToDo and removes the archive fetched in the previous step.
        RemoteGD(remote, "GPATH/NC/c.txt", #2024-01-01 08:00:00#)
        Assert.Equal(GTransmissionModel.CheckReceiveStatus.NothingToDo, m.CheckReceive())
        Assert.False(File.Exists(local))

        ' Without a remote manifest, CheckReceive returns Fail.
        File.Delete(Path.Combine(remote, "Worktrans", "#GD.g7data.manifest"))
        Assert.Equal(GTransmissionModel.CheckReceiveStatus.Fail, m.CheckReceive())
    End Sub
End Class

Public Class NetworkFtpTests
    Inherits NetworkBase
    Implements IClassFixture(Of NetworkFtpServer)
    ''' <summary>
    ''' xUnit builds one FTP server for the whole class, passes it to each test's constructor, and
    ''' disposes it after the last test.
    ''' </summary>
    Private ReadOnly Srv As NetworkFtpServer

    Public Sub New(ByVal srv As NetworkFtpServer)
        Me.Srv = srv
    End Sub

    Private Function Ftp(Optional ByVal password As String = "pw") As GTransmissionConfig
        Return Config("127.0.0.1:" & Srv.Port, ftp:=True, password:=password)
    End Function

    <Fact>
    Public Sub SelectDestinationLogsInAndCloseSessionEndsTheSession()
        Dim tn = TestInstall.GT.TransNet
        ' A wrong password makes SelectDestination fail in CreateSession, and the error Info names
        ' the user, host and port.
        Assert.False(tn.SelectDestination(Ftp("wrong"), Desk()))
        Assert.Equal("CreateSession", TestInstall.GT.Error.Method)
        Assert.Equal("desk@127.0.0.1:" & Srv.Port, TestInstall.GT.Error.Info)
        Select_(Ftp())
        ' The season file is placed on the FTP root so that TestSeason can read it over the
        ' session.
        Put(Srv.Folder, "INI\GSeason.ini", "[Season]" & vbLf & "Code=" & TestInstall.Season & vbLf)
        Assert.True(tn.TestSeason())
        tn.CloseSession()
        ' After CloseSession the same check fails, which shows that TestSeason relies on the open
        ' session.
        Assert.False(tn.TestSeason())
    End Sub

    ''' <summary>Another site, in its own AppDomain, reads the remote season over FTP.</summary>
    Public Class OtherSite
        Inherits MarshalByRefObject
        Public Function TestSeasonOverFtp(ByVal settingsFile As String, ByVal host As String) As Boolean
            ' G7INI is set before GTGlobal is created and Init runs, so the new instance reads the
            ' other install's settings file.
            Environment.SetEnvironmentVariable("G7INI", settingsFile)
            Dim GT = New GTGlobal().GT
            ' AndAlso stops at the first step that fails, so a failed Init or a failed login
            ' returns False without calling TestSeason.
            Return GT.Init() AndAlso GT.TransNet.SelectDestination(Config(host, ftp:=True), Desk()) AndAlso GT.TransNet.TestSeason()
        End Function
    End Class

    <Fact>
    Public Sub PassiveModeZeroInGTransmissionIniUsesActiveMode()
        Dim other As New TestInstall(TestInstall.Season, True)
        Dim ini = other.P("Local", "LocalIni", "GTransmission.ini")
        ' Replace only has an effect if the ini contains the exact text "PassiveMode=1".
        File.WriteAllText(ini, File.ReadAllText(ini).Replace("PassiveMode=1", "PassiveMode=0"))
        Put(Srv.Folder, "INI\GSeason.ini", "[Season]" & vbLf & "Code=" & TestInstall.Season & vbLf)
        ' The current log length marks where this test's own FTP commands start.
        Dim before = Srv.Log.Length
        Assert.True(TestInstall.Elsewhere(Function(s As OtherSite) s.TestSeasonOverFtp(other.SettingsFile, "127.0.0.1:" & Srv.Port)))
        ' In pyftpdlib's debug log, "<-" marks a command received from the client. PORT or EPRT
        ' appears only when the client uses active mode.
        Assert.Matches("<- (PORT|EPRT) ", Srv.Log.Substring(before))
    End Sub

    <Fact>
    Public Sub SendNetworkPutsTheFilesOnTheFtpServer()
        Put(Inst.P("Data"), "FS\Out\a.txt", "alpha")
        Put(Inst.P("Data"), "FS\Out\Base.mdb", "db")
        Put(Srv.Folder, "FS\Db\Base.LDB", "lock")
        ' Neither line has backup or delete, so a.txt stays in the local Out folder. The Base.LDB
        ' on the server is still removed when Base.mdb arrives.
        Dim m = Model("FTPS", "", "GPATH\FS\Out\*.txt dest=GPATH\FS\New\Txt", "GPATH\FS\Out\Base.mdb dest=GPATH\FS\Db")
        Select_(Ftp())

        Assert.True(m.SearchLocalFiles())
        Assert.True(m.SendNetwork())
        Assert.Equal("alpha", Text(Srv.Folder, "FS\New\Txt\a.txt"))
        Assert.Equal("db", Text(Srv.Folder, "FS\Db\Base.mdb"))
        Assert.False(Has(Srv.Folder, "FS\Db\Base.LDB"))
        Assert.True(Has(Inst.P("Data"), "FS\Out\a.txt"))
    End Sub

    <Fact>
    Public Sub ReceiveNetworkDirectListsTheFtpFolder()
        Put(Srv.Folder, "FR\Out\x.txt", "ex")
        Put(Srv.Folder, "FR\Out\y.txt", "why")
        Put(Srv.Folder, "FR\Out\z.dat", "zed")
        Dim m = Model("FTPR", "SecureReceiveNetwork=0", "GPATH\FR\Out\*.txt dest=GPATH\FR\In")
        Select_(Ftp())

        Assert.True(m.ReceiveNetwork(True))
        Assert.Equal("ex", Text(Inst.P("Data"), "FR\In\x.txt"))
        Assert.Equal("why", Text(Inst.P("Data"), "FR\In\y.txt"))
        Assert.False(Has(Inst.P("Data"), "FR\In\z.dat"))
    End Sub

    <Fact>
    Public Sub SendNetworkIndirectPutsArchiveAndManifestOnTheFtpServer()
        Dim m = PreparedGD("FI")
        Select_(Ftp())
        Assert.True(m.SendNetworkIndirect())
        SameWorktrans(Srv.Folder)
    End Sub

    <Fact>
    Public Sub ReceiveNetworkValidatedUnzipsTheFtpArchive()
        RemoteGD(Srv.Folder, "GPATH/FV/v.txt", #2024-03-01 08:00:00#)
        ' UseValidation=1 makes ReceiveNetwork fetch the archive, unpack entry GPATH/FV/v.txt into
        ' Data\FV\v.txt, and then delete the local archive and manifest.
        Dim m = Model("#GD", "Direction=1;UseValidation=1", "GPATH\FV\*.txt")
        Select_(Ftp())
        Assert.True(m.ReceiveNetwork(True))
        Assert.Equal("AB", Text(Inst.P("Data"), "FV\v.txt"))
        Assert.False(File.Exists(Inst.P("Data", "Worktrans", "#GD.g7data")))
        Assert.False(File.Exists(Inst.P("Data", "Worktrans", "#GD.g7data.manifest")))
    End Sub
End Class

Public Class NetworkMailTests
    Inherits NetworkBase
    Implements IClassFixture(Of NetworkSmtpServer)
    Private ReadOnly Srv As NetworkSmtpServer

    Public Sub New(ByVal srv As NetworkSmtpServer)
        Me.Srv = srv
    End Sub

    <Fact>
    Public Sub SendNetworkMailsEachFileAsAnAttachment()
        Put(Inst.P("Data"), "NM\Out\a.txt", "alpha")
        Put(Inst.P("Data"), "NM\Out\b.txt", "beta")
        Dim m = Model("NETM", "", "GPATH\NM\Out\*.txt dest=GPATH\NM\In delete")
        ' For mail, the network path holds the recipient address, and ECTMail makes IsByMail true.
        ' The season and local-path checks both still pass.
        Dim tn = Select_(Config("central@example.test", GDeclaration.ECurrentTransmission.ECTMail))
        Assert.True(tn.IsByMail)
        Assert.True(tn.TestSeason())
        Assert.True(tn.TestPathNotEqualGPath())
        ' The SMTP port is switched to the sink's port and restored in Finally, so an assert
        ' failure inside the Try cannot leave it changed for later tests.
        Dim port = TestInstall.GT.ConfigMail.SmtpPort
        TestInstall.GT.ConfigMail.SmtpPort = Srv.Port
        Try
            Assert.True(m.SearchLocalFiles())
            Assert.True(m.SendNetwork())
        Finally
            TestInstall.GT.ConfigMail.SmtpPort = port
        End Try

        ' The Mailbox handler writes each message as a file in the maildir's "new" folder. Two
        ' files here mean one mail per sent file.
        Dim mails = Directory.GetFiles(Path.Combine(Srv.Folder, "new")).Select(Function(f) File.ReadAllText(f)).ToList()
        Assert.Equal(2, mails.Count)
        For Each msg In mails
            Assert.Contains("From: desk@example.test", msg)
            Assert.Contains("To: central@example.test", msg)
            Assert.Contains("Subject: Transmission - Desk 1", msg)
        Next
        ' Attachments are base64-encoded, so the test looks for the encoded bytes of each file's
        ' text next to its name. The delete option then removes the source files.
        Assert.Contains(mails, Function(x) x.Contains("name=a.txt") AndAlso x.Contains(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("alpha"))))
        Assert.Contains(mails, Function(x) x.Contains("name=b.txt") AndAlso x.Contains(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("beta"))))
        Assert.False(Has(Inst.P("Data"), "NM\Out\a.txt"))
    End Sub
End Class
