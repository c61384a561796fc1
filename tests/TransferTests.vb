Imports System.IO
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit
Imports GTransmission

''' <summary>
''' Planning files, transmission models, disk and local transfers. Every folder and model
''' these tests make is named T4... inside the shared install.
''' </summary>
Public Class TransferTests

    ''' <summary>
    ''' Creates the parent folders first, so tests can write to new T4 paths.
    ''' </summary>
    Private Shared Sub Put(ByVal file As String, ByVal text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
    End Sub

    ''' <summary>
    ''' Writes a model ini with a Header section and a Files section into G7/Model/DataTransfer,
    ''' then loads it by code for company C1. Returns Nothing when the model is refused.
    ''' </summary>
    Private Shared Function Model(ByVal code As String, ByVal header As String, ByVal ParamArray files() As String) As GTransmissionModel
        Dim inst = TestInstall.Current
        Put(inst.P("G7", "Model", "DataTransfer", code & ".ini"), "[Header]" & vbCrLf & "Code=" & code & vbCrLf & header & vbCrLf & "[Files]" & vbCrLf & String.Join(vbCrLf, files) & vbCrLf)
        Return GTransmissionModel.GetTransmissionModelByCode(code, "C1")
    End Function

    ''' <summary>
    ''' Returns entry names in stored order and passes the archive comment back through the ByRef
    ''' argument.
    ''' </summary>
    Private Shared Function Entries(ByVal zip As String, ByRef comment As String) As List(Of String)
        Using zf As New ZipFile(zip)
            comment = zf.ZipFileComment
            Return zf.Cast(Of ZipEntry).Select(Function(e) e.Name).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Each entry's content is its own name in ASCII, so an extracted file shows which entry it
    ''' came from.
    ''' </summary>
    Private Shared Sub MakeArchive(ByVal zip As String, ByVal comment As String, ByVal ParamArray names() As String)
        Using zs As New ZipOutputStream(IO.File.Create(zip))
            zs.SetComment(comment)
            For Each n In names
                zs.PutNextEntry(New ZipEntry(n))
                Dim b = Encoding.ASCII.GetBytes(n)
                zs.Write(b, 0, b.Length)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PlanningLinesAreWrittenAsUnicodeAndReadBack()
        Dim inst = TestInstall.Current
        Directory.CreateDirectory(inst.P("Local", "Transmission", "Planning"))
        Dim pl As New GPlanning
        pl.Init("T4.pln")
        Dim first As New GPlanningLine With {.strModel = "#GD", .nDir = CType(1, GDeclaration.ETransDir)}
        first.CashDesks.Add("01")
        first.CashDesks.Add("02")
        Assert.True(pl.Add(first, True))
        Assert.True(pl.Add(New GPlanningLine With {.strModel = "ART", .nDir = CType(2, GDeclaration.ETransDir)}, False))
        ' Appends a ";" comment line, a blank line, and a lowercase line whose cash desk list has
        ' an empty item between two semicolons.
        IO.File.AppendAllText(inst.P("Local", "Transmission", "Planning", "T4.pln"), "; note" & vbCrLf & vbCrLf & "cd=03;;04 model=cli dir=0" & vbCrLf, Encoding.Unicode)

        Dim bytes = IO.File.ReadAllBytes(inst.P("Local", "Transmission", "Planning", "T4.pln"))
        ' FF FE is the UTF-16 little-endian byte order mark, which shows the planning file was
        ' written as Unicode.
        Assert.Equal({&HFFUS, &HFEUS}, {CUShort(bytes(0)), CUShort(bytes(1))})
        Assert.True(pl.Read())
        ' Only three lines count, so the comment line and the blank line are skipped.
        Assert.Equal(3, pl.PlanningLines.Count)
        Dim seen As New List(Of String)
        For Each l As GPlanningLine In pl.PlanningLines
            seen.Add(l.strModel & "/" & CInt(l.nDir) & "/" & String.Join(";", l.CashDesks.Cast(Of String)))
        Next
        ' The model name is upper-cased and the empty cash desk is dropped. ART has no desks, so
        ' its part after the last slash is empty.
        Assert.Equal({"#GD/1/01;02", "ART/2/", "CLI/0/03;04"}, seen)
    End Sub

    <Fact>
    Public Sub PlanningReadStopsAtABadLine()
        Dim inst = TestInstall.Current
        Dim file = inst.P("Local", "Transmission", "Planning", "T4bad.pln")
        ' The second line uses SPEED in place of DIR, so the read should fail there.
        Put(file, "MODEL=A DIR=1" & vbCrLf & "MODEL=B SPEED=3" & vbCrLf & "MODEL=C DIR=1" & vbCrLf)
        Dim pl As New GPlanning
        pl.Init("T4bad.pln")
        Assert.False(pl.Read())
        ' Only line A is kept, which shows that reading stops at the bad line and line C is never
        ' loaded.
        Assert.Equal(1, pl.PlanningLines.Count)
        Assert.Equal(9, TestInstall.GT.Error.Domain)
        Assert.Equal(1, TestInstall.GT.Error.Label)
    End Sub

    <Fact>
    Public Sub ModelIsReadAndSearchSkipsEmptyFiles()
        Dim inst = TestInstall.Current
        Put(inst.P("Data", "T4 Search", "C1", "a.txt"), "a")
        Put(inst.P("Data", "T4 Search", "C1", "e.txt"), "")
        Put(inst.P("Data", "T4 Search", "C1", "b.dat"), "b")
        ' The <COMPANY> placeholder is expected to resolve to C1, the company that Model passes.
        Dim tm = Model("T4SEARCH", "Label=Search" & vbCrLf & "Direction=2" & vbCrLf & "EnableIndirectTransmission=1",
                       "file=""GPATH\T4 Search\<COMPANY>\*.txt"" dest=GSHAREDPATH\T4In")
        Assert.NotNull(tm)
        ' The eight-character code comes back cut to its first five characters.
        Assert.Equal("T4SEA", tm.Code)
        Assert.Equal("Search", tm.Label)
        Assert.Equal(GTransmissionModel.ETransmissionDirection.ETDirAD, tm.Direction)
        Assert.False(tm.EnableIndirectTransmission)
        ' Of the *.txt files, only a.txt has content. b.dat does not match the pattern.
        Assert.True(tm.SearchLocalFiles())

        IO.File.Delete(inst.P("Data", "T4 Search", "C1", "a.txt"))
        ' With only the empty e.txt left, the search fails, so empty files do not count as found.
        Assert.False(tm.SearchLocalFiles())
        Assert.Equal(8, TestInstall.GT.Error.Domain)
        Assert.Equal(1, TestInstall.GT.Error.Label)
    End Sub

    <Fact>
    Public Sub ModelWithAnUnknownKeywordIsRefused()
        Assert.Null(Model("T4BAD", "Label=Bad", "file=GPATH\T4\a.txt copy"))
        Assert.Equal(8, TestInstall.GT.Error.Domain)
        Assert.Equal(5, TestInstall.GT.Error.Label)
    End Sub

    <Fact>
    Public Sub SendDiskZipsRenamedEntriesThenBacksUpAndDeletes()
        Dim inst = TestInstall.Current
        Put(inst.P("Data", "T4Send", "a.txt"), "a")
        Put(inst.P("Data", "T4Send", "e.txt"), "")
        Put(inst.P("Local", "T4Cfg", "c.ini"), "c")
        Put(inst.P("Shared", "T4Abs", "x.txt"), "x")
        Dim tm = Model("T4D", "Label=Disk",
                       "file=GPATH\T4Send\*.txt backup=GPATH\T4Bak\<DATE>\",
                       "file=G7PATH\T4Cfg\c.ini dest=GSHAREDPATH\T4In delete",
                       "file=" & inst.P("Shared") & "\T4Abs\x.txt")
        ' The GT error text is shown if the send fails.
        Assert.True(tm.SendDisk(), TestInstall.GT.Error.ToString())

        Dim comment As String = Nothing
        ' The archive goes to the Drive root as the model code plus .g7data, and its comment
        ' carries the season code.
        Dim names = Entries(inst.P("Drive", "T4D.g7data"), comment)
        Assert.Equal(TestInstall.Season, comment)
        ' e.txt is empty and is left out. Entry names use the root placeholder and forward
        ' slashes.
        Assert.Equal(3, names.Count)
        Assert.Equal("GPATH/T4Send/a.txt", names(0))
        ' The file with a dest option is stored under its destination path, not its source path.
        Assert.Equal("GSHAREDPATH/T4In/c.ini", names(1))
        Assert.False(IO.File.Exists(inst.P("Data", "T4Send", "a.txt")))
        ' <DATE> expands to yyyyMMdd, and the sent file is moved into that backup folder.
        Assert.True(IO.File.Exists(inst.P("Data", "T4Bak", Now.ToString("yyyyMMdd"), "a.txt")))
        Assert.True(IO.File.Exists(inst.P("Data", "T4Send", "e.txt")))
        Assert.False(IO.File.Exists(inst.P("Local", "T4Cfg", "c.ini")))
        ' The absolute-path line has no backup or delete option, so its source stays.
        Assert.True(IO.File.Exists(inst.P("Shared", "T4Abs", "x.txt")))
    End Sub

    <Fact>
    Public Sub SendDiskWithUseBitArchiveCarriesOnlyTheFilesChangedSinceTheLastSend()
        Dim inst = TestInstall.Current
        Put(inst.P("Data", "T4Bit", "a.txt"), "a")
        Put(inst.P("Data", "T4Bit", "b.txt"), "b")
        Dim tm = Model("T4BIT", "Label=Bit" & vbCrLf & "UseBitArchive=1", "file=GPATH\T4Bit\*.txt")
        Dim comment As String = Nothing
        Assert.True(tm.SendDisk(), TestInstall.GT.Error.ToString())
        Assert.Equal({"GPATH/T4Bit/a.txt", "GPATH/T4Bit/b.txt"}, Entries(inst.P("Drive", "T4BIT.g7data"), comment).OrderBy(Function(n) n))
        ' Nothing has changed since the send, so the search finds no files.
        Assert.False(tm.SearchLocalFiles())

        Put(inst.P("Data", "T4Bit", "b.txt"), "b2")
        Assert.True(tm.SendDisk(), TestInstall.GT.Error.ToString())
        ' Only the rewritten b.txt is sent, and the new archive replaces the earlier one at the
        ' same path.
        Assert.Equal({"GPATH/T4Bit/b.txt"}, Entries(inst.P("Drive", "T4BIT.g7data"), comment))
    End Sub

    <Fact>
    Public Sub SendDiskThatCannotDeleteThePreviousArchiveReconnectsTheDatabases()
        Dim inst = TestInstall.Current
        Put(inst.P("Data", "T4Lock", "a.txt"), "a")
        Put(inst.P("Drive", "T4L.g7data"), "old")
        Dim tm = Model("T4L", "Label=Locked", "file=GPATH\T4Lock\*.txt")
        ' chattr +i stops the old archive from being deleted. The Finally block clears the flag
        ' again even if the assertion fails.
        TestInstall.Immutable(inst.P("Drive", "T4L.g7data"), True)
        Try
            Assert.False(tm.SendDisk())
        Finally
            TestInstall.Immutable(inst.P("Drive", "T4L.g7data"), False)
        End Try
        Dim rs As GBasic.GMDBResultSet = Nothing, n As Integer
        ' A query through GDataProxy must still work after the failed send, showing the databases
        ' were reconnected.
        Assert.True(GData.GDataProxy.ExecuteQueryWithResult("SELECT Code FROM CashDesk", rs, n))
        Assert.Equal("old", IO.File.ReadAllText(inst.P("Drive", "T4L.g7data")))
    End Sub

    <Fact>
    Public Sub ReceiveDiskCopiesEachRootOverTheLocalOne()
        Dim inst = TestInstall.Current
        ' The three entries use three different root placeholders.
        MakeArchive(inst.P("Drive", "T4R.g7data"), TestInstall.Season, "GPATH/T4Recv/r.txt", "G7PATH/T4Recv/g.txt", "GSHAREDPATH/T4Recv/s.txt")
        Dim tm = Model("T4R", "Label=Receive", "file=GPATH\T4Recv\*.txt")
        Assert.True(tm.ReceiveDisk())
        ' Each root maps to its folder in the settings file: GPATH to Data, G7PATH to G7 and
        ' GSHAREDPATH to Shared. All three are restored even though the model lists only a GPATH
        ' pattern.
        Assert.Equal("GPATH/T4Recv/r.txt", IO.File.ReadAllText(inst.P("Data", "T4Recv", "r.txt")))
        Assert.Equal("G7PATH/T4Recv/g.txt", IO.File.ReadAllText(inst.P("G7", "T4Recv", "g.txt")))
        Assert.Equal("GSHAREDPATH/T4Recv/s.txt", IO.File.ReadAllText(inst.P("Shared", "T4Recv", "s.txt")))
    End Sub

    <Fact>
    Public Sub ReceiveLocalRefusesAnArchiveOfAnotherSeason()
        Dim inst = TestInstall.Current
        Dim zip = inst.P("Drive", "T4old.g7data")
        ' The comment S23 differs from the install season S24.
        MakeArchive(zip, "S23", "GPATH/T4Old/o.txt")
        Dim tm = Model("T4O", "Label=Old", "file=GPATH\T4Old\*.txt")
        Assert.False(tm.ReceiveLocal(zip, True))
        Assert.Equal(8, TestInstall.GT.Error.Domain)
        Assert.Equal(0, TestInstall.GT.Error.Label)
        ' Refusing the archive means nothing is extracted.
        Assert.False(IO.File.Exists(inst.P("Data", "T4Old", "o.txt")))

        ' The archive path does not exist, so the error reports "File not found" with the path as
        ' its info.
        Assert.False(tm.ReceiveLocal(inst.P("Drive", "T4none.g7data"), True))
        Assert.Equal("File not found", TestInstall.GT.Error.Message)
        Assert.EndsWith("T4none.g7data", TestInstall.GT.Error.Info)
    End Sub

    <Fact>
    Public Sub PrepareIndirectWritesArchiveAndManifest()
        Dim inst = TestInstall.Current
        ' Leaves DataInfo with one row and a known LastUpdateDate, which the manifest should copy.
        inst.GData("DELETE FROM DataInfo")
        inst.GData("INSERT INTO DataInfo (LastUpdateDate) VALUES (@p0)", #2024-05-06 07:08:09#)
        Put(inst.P("Data", "T4GD", "g.db"), "g")
        Dim tm = Model("#GD", "Label=GD" & vbCrLf & "Direction=1", "file=GPATH\T4GD\*.db delete")
        Assert.True(tm.PrepareIndirect(), TestInstall.GT.Error.ToString())

        Dim comment As String = Nothing
        ' Indirect preparation writes to Data/Worktrans instead of the Drive folder.
        Assert.Equal({"GPATH/T4GD/g.db"}, Entries(inst.P("Data", "Worktrans", "#GD.g7data"), comment))
        Assert.Equal(TestInstall.Season, comment)
        ' The source stays even though its file line has the delete option.
        Assert.True(IO.File.Exists(inst.P("Data", "T4GD", "g.db")))
        Dim m = GManifest.Load(inst.P("Data", "Worktrans", "#GD.g7data.manifest"))
        Assert.Equal(#2024-05-06 07:08:09#, m.LastUpdateDate)
        Assert.Equal(TestInstall.Season, m.SeasonCode)

        ' Load returns Nothing for a missing manifest and for truncated XML.
        Assert.Null(GManifest.Load(inst.P("Data", "Worktrans", "T4none.manifest")))
        Put(inst.P("Data", "Worktrans", "T4bad.manifest"), "<GManifest><LastUpdateDate>never")
        Assert.Null(GManifest.Load(inst.P("Data", "Worktrans", "T4bad.manifest")))
    End Sub
End Class
