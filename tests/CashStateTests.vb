Imports System.IO
Imports GTransmission
Imports Xunit

''' <summary>
''' GT.CopyCashState on its routes: share, FTP, mail and disk. Each test uses its own company code,
''' two shift databases (SQLite files where GSale keeps them) and the cash desk D1, whose receiving
''' master in GData is CEN.
''' </summary>
Public Class CashStateTests
    ''' <summary>
    ''' ShiftFile's fixed day folder has to match this day; the loaded shifts use Day and their
    ''' files sit under that folder, so changing one means changing the other.
    ''' </summary>
    Private Shared ReadOnly Day As Date = #2024-03-01#
    Private ReadOnly inst As TestInstall = TestInstall.Current
    Private ReadOnly GT As GGTransmission = TestInstall.GT

    ''' <summary>The GData rows of the company, and two shifts of D1 loaded as a host gets them.</summary>
    Private Function Shifts(ByVal company As String) As GSale.GCollectionGSCashState
        ' Currency uses INSERT OR IGNORE because its rows are shared by every test. The CashDesk
        ' and Transmission rows are keyed by company, and each test uses its own company code.
        inst.GData("INSERT OR IGNORE INTO Currency (Code, Rank) VALUES ('EUR', 1), ('CHF', 2)")
        inst.GData("INSERT INTO CashDesk (CompanyCode, Code, Label) VALUES (@p0, 'D1', 'Desk one'), (@p0, 'CEN', 'Central')", company)
        ' Links desk D1 to master CEN in the receive direction. Config later selects CEN as the
        ' destination of D1's shifts.
        inst.GData("INSERT INTO Transmission (CompanyCode, Code, TFunction, Master_CompanyCode, Master_Code) VALUES (@p0, 'D1', @p1, @p0, 'CEN')",
                   company, CInt(GData.GDeclaration.ETransmissionDirection.EReceive))
        Dim coll As New GSale.GCollectionGSCashState
        For pos As Integer = 1 To 2
            ' Each shift gets its own SQLite file, created before GetSCashState loads it. The file
            ' name carries the same U1, M1, D1 codes and position that are passed to
            ' GetSCashState.
            Dim f As String = ShiftFile(inst.P("Data"), company, pos)
            Directory.CreateDirectory(Path.GetDirectoryName(f))
            TestInstall.RunScript(f, "CREATE TABLE CashState (InternalRef VARCHAR(50), CreationDate DATETIME, Status INTEGER);" &
                                     "CREATE TABLE Payment (Currency VARCHAR(3), Amount DOUBLE)")
            ' Payments are 100.5 and pos in EUR plus 7 in CHF. AssertTaken expects a turnover of
            ' 101.5 for shift 1 and 102.5 for shift 2, so the CHF amount is not added.
            TestInstall.Sql(f, "INSERT INTO CashState VALUES (@p0, '2024-03-01 08:00:00', @p1)", Ref(company, pos), CInt(GSale.GDeclaration.ECashStateStatus.ECSSValidated))
            TestInstall.Sql(f, "INSERT INTO Payment VALUES ('EUR', 100.5), ('EUR', @p0), ('CHF', 7)", pos)
            Assert.True(GSale.GSLGlobal.GSL.GetSCashState(Str(company), New GBasic.GBDate With {.Value = Day}, Str("U1"), Str("M1"), Str("D1"), pos))
            coll.Add(GSale.GSLGlobal.GSL.SCashState)
        Next
        Return coll
    End Function

    ''' <summary>
    ''' For example, company SH and position 2 give root\DB\SH\&lt;day folder&gt;\SH-U1-M1-D1-2.mdb.
    ''' </summary>
    Private Shared Function ShiftFile(ByVal root As String, ByVal company As String, ByVal pos As Integer) As String
        Return Path.Combine(root, "DB", company, "20240301", company & "-U1-M1-D1-" & pos & ".mdb")
    End Function

    Private Shared Function Ref(ByVal company As String, ByVal pos As Integer) As String
        Return company & "-REF" & pos
    End Function

    Private Shared Function Str(ByVal s As String) As GBasic.GBString
        Return New GBasic.GBString With {.Value = s}
    End Function

    Private Function Desk(ByVal company As String) As GData.GCashDesk
        Dim cd As GData.GCashDesk = Nothing
        Assert.True(GData.GDGlobal.GD.FindCashDesk(Str(company), Str("D1"), cd))
        Return cd
    End Function

    ''' <summary>The config of the destination CEN, selected in GT.TransNet; with ftpUser, over FTP.</summary>
    Private Function Config(ByVal company As String, ByVal current As GDeclaration.ECurrentTransmission, ByVal networkPath As String, Optional ByVal ftpUser As String = "") As GTransmissionConfig
        ' With ftpUser empty the route is a share at networkPath. Otherwise UseFTP is set, the
        ' user and a fixed password are filled in, and networkPath is given as host:port.
        Dim TC As New GTransmissionConfig
        TC.CompanyCode.Value = company
        TC.CashDeskCode.Value = "CEN"
        TC.Current = current
        TC.NetworkPath.Value = networkPath
        TC.UseFTP.Value = ftpUser <> ""
        TC.UserModem.Value = ftpUser
        TC.Password.Value = If(ftpUser <> "", "pw", "")
        ' Selecting the destination needs desk D1 to exist in GData, which Shifts has already
        ' inserted.
        Assert.True(GT.TransNet.SelectDestination(TC, Desk(company)))
        Return TC
    End Function

    ''' <summary>Both shifts Taken, their AccountState rows written, their supervision files made.</summary>
    Private Sub AssertTaken(ByVal company As String)
        For pos As Integer = 1 To 2
            ' Each shift's local Status must end as Validated and Taken combined. The AccountState
            ' row must carry TCashDeskCode Vide and a non-null TransmissionDate.
            Dim status = CInt(TestInstall.Sql(ShiftFile(inst.P("Data"), company, pos), "SELECT Status FROM CashState"))
            Assert.Equal(CInt(GSale.GDeclaration.ECashStateStatus.ECSSValidated Or GSale.GDeclaration.ECashStateStatus.ECSSTaken), status)
            Assert.Equal("Vide", inst.Trans("SELECT TCashDeskCode FROM AccountState WHERE CompanyCode = @p0 AND InternalRef = @p1 AND PositionNumber = @p2 AND TransmissionDate IS NOT NULL", company, Ref(company, pos), pos))
            ' The supervision file is named after the shift's internal reference and lists user,
            ' position, turnover, sender D1 and receiver CEN.
            Dim sup As String = File.ReadAllText(inst.P("Data", "Supervision", Ref(company, pos) & ".txt"))
            Assert.Contains("[General]", sup)
            Assert.Contains("User=U1", sup)
            Assert.Contains("PositionNumber=" & pos, sup)
            ' Turnover is formatted in the invariant culture, e.g. 101.5 for shift 1, whatever the
            ' thread culture is.
            Assert.Contains("Turnover=" & (100.5 + pos).ToString(Globalization.CultureInfo.InvariantCulture), sup)
            Assert.Contains("[Trans]", sup)
            Assert.Contains("Sender=D1", sup)
            Assert.Contains("Receiver=CEN", sup)
        Next
    End Sub

    ''' <summary>The zip holds both shifts, under their paths relative to GPath.</summary>
    Private Shared Sub AssertZip(ByVal company As String, ByVal zip As Byte())
        ' Archive entries use forward slashes and paths relative to the data root. They are sorted
        ' before comparing, so entry order in the zip does not matter.
        Using z As New ICSharpCode.SharpZipLib.Zip.ZipFile(New MemoryStream(zip))
            Assert.Equal({"DB/" & company & "/20240301/" & company & "-U1-M1-D1-1.mdb", "DB/" & company & "/20240301/" & company & "-U1-M1-D1-2.mdb"},
                         z.Cast(Of ICSharpCode.SharpZipLib.Zip.ZipEntry).Select(Function(e) e.Name).OrderBy(Function(n) n).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ShareRouteCopiesEachShiftToTheSameFolderOnTheShare()
        Dim coll = Shifts("SH")
        Dim remote As String = inst.P("RemoteSH")
        Directory.CreateDirectory(remote)
        Dim TC = Config("SH", GDeclaration.ECurrentTransmission.ECTNetwork, remote)
        ' The second shift already has its AccountState row, which is updated.
        inst.Trans("INSERT INTO AccountState (CompanyCode, InternalRef, PositionNumber, AccountingDate, TCashDeskCode, TransmissionDate) VALUES ('SH', @p0, 2, '2024-03-01 00:00:00', 'OLD', '2020-01-01 00:00:00')", Ref("SH", 2))

        ' The AccountState row inserted for shift 2 must be updated rather than duplicated.
        ' AssertTaken's lookup then finds Vide instead of OLD.
        Assert.True(GT.CopyCashState(TC, coll, Str("D1"), True))

        For pos As Integer = 1 To 2
            Assert.Equal(Ref("SH", pos), TestInstall.Sql(ShiftFile(remote, "SH", pos), "SELECT InternalRef FROM CashState"))
        Next
        AssertTaken("SH")
    End Sub

    <Fact>
    Public Sub ShiftAlreadyOnTheShareIsNotSentAgainButAnUnreadableCopyIs()
        Dim coll = Shifts("AX")
        Dim remote As String = inst.P("RemoteAX")
        Directory.CreateDirectory(Path.GetDirectoryName(ShiftFile(remote, "AX", 1)))
        ' Shift 1 already exists remotely as a readable database with a different table. If it
        ' were overwritten, RemoteCopy would be gone and the count query would fail.
        TestInstall.RunScript(ShiftFile(remote, "AX", 1), "CREATE TABLE RemoteCopy (Id INTEGER)")
        ' Shift 2's remote copy is plain text, so it must be replaced by the real shift file.
        File.WriteAllText(ShiftFile(remote, "AX", 2), "not a database")
        Dim TC = Config("AX", GDeclaration.ECurrentTransmission.ECTNetwork, remote)

        Assert.True(GT.CopyCashState(TC, coll, Str("D1"), True))

        Assert.Equal(0L, TestInstall.Sql(ShiftFile(remote, "AX", 1), "SELECT COUNT(*) FROM RemoteCopy"))
        Assert.Equal(Ref("AX", 2), TestInstall.Sql(ShiftFile(remote, "AX", 2), "SELECT InternalRef FROM CashState"))
        AssertTaken("AX")
    End Sub

    <Fact>
    Public Sub FtpRouteSendsEachShiftToTheSameFolderOnTheServer()
        Dim coll = Shifts("FT")
        ' The session is closed in the Finally block before the FTP server is disposed. The
        ' uploaded files are checked in ftp.Folder while the server's folder still exists.
        Using ftp As New NetworkFtpServer
            Dim TC = Config("FT", GDeclaration.ECurrentTransmission.ECTNetwork, "127.0.0.1:" & ftp.Port, "desk")
            Try
                Assert.True(GT.CopyCashState(TC, coll, Str("D1"), True))
            Finally
                GT.TransNet.CloseSession()
            End Try
            For pos As Integer = 1 To 2
                Assert.Equal(Ref("FT", pos), TestInstall.Sql(ShiftFile(ftp.Folder, "FT", pos), "SELECT InternalRef FROM CashState"))
            Next
        End Using
        AssertTaken("FT")
    End Sub

    <Fact>
    Public Sub MailRouteSendsTheZipAsAnAttachmentAndDeletesIt()
        Dim coll = Shifts("ML")
        ' GT is shared across tests, so its SMTP port is saved and restored whatever the outcome.
        Dim savedPort As Integer = GT.ConfigMail.SmtpPort
        Dim mail As String
        Using smtp As New NetworkSmtpServer
            GT.ConfigMail.SmtpPort = smtp.Port
            Try
                Dim TC = Config("ML", GDeclaration.ECurrentTransmission.ECTMail, "central@example.test")
                Assert.True(GT.CopyCashState(TC, coll, Str("D1"), True))
            Finally
                GT.ConfigMail.SmtpPort = savedPort
            End Try
            ' Exactly one message may land in the server's new folder.
            mail = File.ReadAllText(Directory.GetFiles(Path.Combine(smtp.Folder, "new")).Single())
        End Using

        Assert.Contains("To: central@example.test", mail)
        ' Captures the attachment name (company, desk, CashState, 14 digits, .g7data) and its
        ' base64 body, which runs until a line with other characters.
        Dim m = Text.RegularExpressions.Regex.Match(mail, "filename=""?(ML-D1-CashState-\d{14}\.g7data)""?[^\n]*\n(?:[^\n]+\n)*\r?\n([A-Za-z0-9+/=\r\n]+)")
        Assert.True(m.Success, mail)
        ' The zip built in the temp folder under the attachment name must be deleted once the mail
        ' is sent.
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), m.Groups(1).Value)))
        AssertZip("ML", Convert.FromBase64String(m.Groups(2).Value.Replace(vbCr, "").Replace(vbLf, "")))
        AssertTaken("ML")
    End Sub

    <Fact>
    Public Sub DiskRouteZipsTheShiftsToTheDrive()
        Dim coll = Shifts("DK")

        ' No config selects the disk route: one archive is written to the drive.
        Assert.True(GT.CopyCashState(Nothing, coll, Str("D1"), True))

        Dim zips = Directory.GetFiles(inst.P("Drive"), "DK-D1-CashState-*.g7data")
        Assert.Single(zips)
        ' The 14 digits after CashState form the timestamp part of the archive name.
        Assert.Matches("^DK-D1-CashState-\d{14}\.g7data$", Path.GetFileName(zips(0)))
        AssertZip("DK", File.ReadAllBytes(zips(0)))
        AssertTaken("DK")
    End Sub

End Class
