Imports System.IO
Imports Xunit
Imports GBasic
Imports GTransmission

''' <summary>
''' The records of the transmission database, the cash desk configuration over GData,
''' raw access, the log and the scrub, through GT and the record classes as a host uses them.
''' </summary>
Public Class RecordTests
    ''' <summary>
    ''' Both fields point to the shared install and its GT, so every test here works on the same
    ''' transmission and GData databases.
    ''' </summary>
    Private ReadOnly inst As TestInstall = TestInstall.Current
    Private ReadOnly GT As GGTransmission = TestInstall.GT

    ''' <summary>
    ''' S and D wrap plain values into the GBString and GBDate parameters that the GT finder methods
    ''' take.
    ''' </summary>
    Private Shared Function S(ByVal v As String) As GBString
        Return New GBString With {.Value = v}
    End Function

    Private Shared Function D(ByVal v As Date) As GBDate
        Return New GBDate With {.Value = v}
    End Function

    <Fact>
    Public Sub TransmissionStateIsAddedFoundUpdatedAndDeleted()
        Dim ts As New GTransmissionState
        ts.TFunction = GTransmissionModel.ETransmissionDirection.ETDirAD
        ' AddNew checks the cash desk code before writing. The error is then cleared with
        ' InitWithString("") so that the Update failure below shows its own Domain of 2.
        Assert.False(ts.AddNew(True))
        Assert.Equal("The cash desk code is mandatory", GT.Error.Message)
        GT.Error.InitWithString("")
        Assert.False(ts.Update(True))
        Assert.Equal(2, GT.Error.Domain)

        ts.CashDeskCode.Value = "TS1"
        ts.TransmissionDate.Value = #2024-04-01 08:00:00#
        Assert.True(ts.AddNew(True))
        ts.TransmissionDate.Value = #2024-04-02 09:30:00#
        Assert.True(ts.Update(True))

        Dim found As New GTransmissionState
        Assert.True(GT.FindTransmissionState(S("TS1"), GTransmissionModel.ETransmissionDirection.ETDirAD, found))
        Assert.Equal(#2024-04-02 09:30:00#, found.TransmissionDate.Value)
        ts.TransmissionDate.Value = #2024-04-03 10:00:00#
        ' AddNew on the same object with a new date stores a second row for the same cash desk and
        ' direction.
        Assert.True(ts.AddNew(True))
        Dim first As New GTransmissionState
        ' The iteration fills the object passed to FindFirst and advances it with FindNext until
        ' False. The two dates are checked with Contains because the order is not asserted.
        Assert.True(GT.FindFirstTransmissionState(S("TS1"), GTransmissionModel.ETransmissionDirection.ETDirAD, first))
        Assert.Equal(GTransmissionModel.ETransmissionDirection.ETDirAD, first.TFunction)
        Dim dates As New List(Of Date) From {first.TransmissionDate.Value}
        Assert.True(GT.FindNextTransmissionState(first))
        dates.Add(first.TransmissionDate.Value)
        Assert.False(GT.FindNextTransmissionState(first))
        Assert.Contains(#2024-04-02 09:30:00#, dates)
        Assert.Contains(#2024-04-03 10:00:00#, dates)

        Assert.True(ts.Delete(True))
        Assert.False(GT.FindTransmissionState(S("TS1"), GTransmissionModel.ETransmissionDirection.ETDirAD, found))
        Assert.Equal("Transmission state not found", GT.Error.Message)
    End Sub

    <Fact>
    Public Sub SaleConfigStatesAreAddedFoundListedAndDeleted()
        Dim sc As New GSCTransmissionState
        sc.NameConfig.Value = "Prices"
        ' The company code is checked before the config name. Update applies the same name check
        ' that AddNew does.
        Assert.False(sc.AddNew(True))
        Assert.Equal("The company code is mandatory", GT.Error.Message)
        sc.CompanyCode.Value = "SC"
        sc.NameConfig.Value = ""
        Assert.False(sc.Update(True))
        Assert.Equal("The config name is mandatory", GT.Error.Message)

        For Each name In {"Prices", "Promos"}
            sc = New GSCTransmissionState
            sc.CompanyCode.Value = "SC"
            sc.NameConfig.Value = name
            sc.CashDeskCode.Value = "C1"
            sc.TransmissionDate.Value = #2024-05-01 10:00:00#
            Assert.True(sc.AddNew(True))
        Next
        ' After the loop, sc holds the "Promos" row, so Update changes only that row's cash desk
        ' to C2, and the finder reads C2 back.
        sc.CashDeskCode.Value = "C2"
        Assert.True(sc.Update(True))

        Dim found As New GSCTransmissionState
        Assert.True(GT.FindSCTransmissionState(S("SC"), S("Promos"), found))
        Assert.Equal("Promos", found.NameConfig.Value)
        Assert.Equal("C2", found.CashDeskCode.Value)

        Dim names As New List(Of String)
        Dim it As New GSCTransmissionState
        ' FindFirst and FindNext reuse one object, so each name is copied out before advancing.
        ' The names are sorted before comparison because the order is not asserted.
        Dim more As Boolean = GT.FindFirstSCTransmissionState(S("SC"), it)
        While more
            names.Add(it.NameConfig.Value)
            more = GT.FindNextSCTransmissionState(it)
        End While
        Assert.Equal({"Prices", "Promos"}, names.OrderBy(Function(n) n).ToArray())

        Assert.True(sc.Delete(True))
        Assert.False(GT.FindSCTransmissionState(S("SC"), S("Promos"), found))
    End Sub

    <Fact>
    Public Sub PartialTransDateIsAddedFoundUpdatedAndDeleted()
        Dim ptd As New GPartialTransDate
        ptd.CompanyCode.Value = "PT"
        ptd.TFunction = GDeclaration.ETypeOfTransmission.ETOTPartInvoice
        ptd.TransmissionDate.Value = #2024-06-01 12:00:00#
        Assert.True(ptd.AddNew(True))
        ptd.TransmissionDate.Value = #2024-06-05 12:00:00#
        Assert.True(ptd.Update(True))

        Dim found As New GPartialTransDate
        ' The row is found by company and type of transmission together, and the finder returns
        ' the date written by Update.
        Assert.True(GT.FindPartialTransDate(S("PT"), GDeclaration.ETypeOfTransmission.ETOTPartInvoice, found))
        Assert.Equal(#2024-06-05 12:00:00#, found.TransmissionDate.Value)

        Assert.True(ptd.Delete(True))
        Assert.False(GT.FindPartialTransDate(S("PT"), GDeclaration.ETypeOfTransmission.ETOTPartInvoice, found))
    End Sub

    <Fact>
    Public Sub DatesFromPTDStartAfterTheStoredDayAndEndNow()
        ' Example, traced through the asserts: PAST is three days ago at 06:00, and its start
        ' becomes two days ago at 06:00. TODAY is today at 00:00:01, and its start is that same
        ' value. FUTURE, two days ahead, yields a null start.
        Dim stored As New Dictionary(Of String, Date) From {
            {"PAST", Now.Date.AddDays(-3).AddHours(6)}, {"TODAY", Now.Date.AddSeconds(1)}, {"FUTURE", Now.Date.AddDays(2)}}
        For Each kv In stored
            Dim ptd As New GPartialTransDate
            ptd.CompanyCode.Value = kv.Key
            ptd.TFunction = GDeclaration.ETypeOfTransmission.ETOTPartAccount
            ptd.TransmissionDate.Value = kv.Value
            Assert.True(ptd.AddNew(True))
        Next

        Dim start As New GBDate, [end] As New GBDate
        GT.GetDatesFromPTD(S("PAST"), GDeclaration.ETypeOfTransmission.ETOTPartAccount, start, [end])
        Assert.Equal(stored("PAST").AddDays(1), start.Value)
        ' The end is the current time, so it must fall within the last minute.
        Assert.InRange([end].Value, Now.AddMinutes(-1), Now)
        GT.GetDatesFromPTD(S("TODAY"), GDeclaration.ETypeOfTransmission.ETOTPartAccount, start, [end])
        Assert.Equal(stored("TODAY"), start.Value)
        GT.GetDatesFromPTD(S("FUTURE"), GDeclaration.ETypeOfTransmission.ETOTPartAccount, start, [end])
        Assert.True(start.IsNull)
        ' start is set to a value first, to show that a company with no stored row clears it
        ' rather than leaving the old value.
        start.Value = Now
        GT.GetDatesFromPTD(S("NONE"), GDeclaration.ETypeOfTransmission.ETOTPartAccount, start, [end])
        Assert.True(start.IsNull)
    End Sub

    ''' <summary>
    ''' The helper uses user U1, model M1 and position 1. These match the parts of the shift file
    ''' names that the scrub test creates.
    ''' </summary>
    Private Shared Function NewAccountState(ByVal company As String, ByVal ref As String, ByVal cashDesk As String, ByVal day As Date) As GAccountState
        Dim a As New GAccountState
        a.CompanyCode.Value = company
        a.InternalRef.Value = ref
        a.UserCode.Value = "U1"
        a.CashDeskModelCode.Value = "M1"
        a.CashDeskCode.Value = cashDesk
        a.PositionNumber = 1
        a.AccountingDate.Value = day
        a.TCashDeskCode.Value = "Vide"
        a.TransmissionDate.Value = #2024-07-02 18:00:00#
        Assert.True(a.AddNew(True))
        Return a
    End Function

    <Fact>
    Public Sub AccountStatesAreAddedFoundListedByDayAndDeleted()
        NewAccountState("AS", "R1", "CD1", #2024-07-01#)
        Dim r2 = NewAccountState("AS", "R2", "CD2", #2024-07-01#)
        NewAccountState("AS", "R3", "CD1", #2024-07-02#)
        r2.UserCode.Value = "U9"
        Assert.True(r2.Update(True))

        Dim found As New GAccountState
        Assert.True(GT.FindAccountState(S("AS"), S("R2"), found))
        Assert.Equal("U9", found.UserCode.Value)
        Assert.Equal("CD2", found.CashDeskCode.Value)
        Assert.Equal(#2024-07-01#, found.AccountingDate.Value)

        Dim refs As New List(Of String)
        Dim it As New GAccountState
        ' The list is filtered by company and accounting day, so R3, which falls on the next day,
        ' is left out.
        Dim more As Boolean = GT.FindFirstAccountState(S("AS"), D(#2024-07-01#), it)
        While more
            refs.Add(it.InternalRef.Value)
            more = GT.FindNextAccountState(it)
        End While
        Assert.Equal({"R1", "R2"}, refs.OrderBy(Function(r) r).ToArray())

        Assert.True(r2.Delete(True))
        Assert.False(GT.FindAccountState(S("AS"), S("R2"), found))
    End Sub

    <Fact>
    Public Sub TransmissionConfigIsAddedUpdatedFoundAndDeleted()
        Dim tc As New GTransmissionConfig
        tc.CashDeskCode.Value = "T1"
        ' The company code is checked first. With the company set and the cash desk empty, the
        ' error carries Domain 4 and Label 1.
        Assert.False(tc.AddNew(True))
        Assert.Equal("The company code is mandatory", GT.Error.Message)
        tc.CompanyCode.Value = "TC"
        tc.CashDeskCode.Value = ""
        Assert.False(tc.AddNew(True))
        Assert.Equal(4, GT.Error.Domain)
        Assert.Equal(1, GT.Error.Label)

        tc.CashDeskCode.Value = "T1"
        tc.Current = GDeclaration.ECurrentTransmission.ECTModem
        tc.UserModem.Value = "modem"
        Assert.True(tc.AddNew(True))

        Dim found As New GTransmissionConfig
        Assert.True(GTransmissionConfig.FindByCashDeskCode(S("TC"), S("T1"), found))
        ' FoundInTransmissionConfig is True because this row came from TransmissionConfig, unlike
        ' the GData default in the next test.
        Assert.True(found.FoundInTransmissionConfig)
        found.Current = GDeclaration.ECurrentTransmission.ECTMail
        found.Password.Value = "pw"
        ' Update keeps the UserModem value stored by AddNew while changing the method and the
        ' password.
        Assert.True(found.Update(True))
        Dim again As New GTransmissionConfig
        Assert.True(GTransmissionConfig.FindByCashDeskCode(S("TC"), S("T1"), again))
        Assert.Equal(GDeclaration.ECurrentTransmission.ECTMail, again.Current)
        Assert.Equal("pw", again.Password.Value)
        Assert.Equal("modem", again.UserModem.Value)

        ' A config that was never stored deletes nothing.
        Dim fresh As New GTransmissionConfig
        fresh.CompanyCode.Value = "TC"
        fresh.CashDeskCode.Value = "T1"
        Assert.True(fresh.Delete(True))
        Assert.True(GTransmissionConfig.FindByCashDeskCode(S("TC"), S("T1"), again))

        Assert.True(again.Delete(True))
        Assert.False(GTransmissionConfig.FindByCashDeskCode(S("TC"), S("T1"), again))
        Assert.Equal("Transmission config not found", GT.Error.Message)
    End Sub

    <Fact>
    Public Sub FindByCashDeskCodeDefaultsToTheGDataNetworkPath()
        ' This cash desk has a network path in GData but no TransmissionConfig row. The finder
        ' still succeeds, with the network method, that path, and no FTP.
        inst.GData("INSERT INTO CashDesk (CompanyCode, Code, Label, NetworkPath) VALUES (@p0, @p1, @p2, @p3)", "ND", "N1", "Net desk", "/srv/n1")
        Dim tc As New GTransmissionConfig
        Assert.True(GTransmissionConfig.FindByCashDeskCode(S("ND"), S("N1"), tc))
        Assert.False(tc.FoundInTransmissionConfig)
        Assert.Equal(GDeclaration.ECurrentTransmission.ECTNetwork, tc.Current)
        Assert.Equal("/srv/n1", tc.NetworkPath.Value)
        Assert.False(tc.UseFTP.Value)
        ' Update stores a config that was not found.
        Assert.True(tc.Update(True))
        Assert.Equal("/srv/n1", inst.Trans("SELECT NetworkPath FROM TransmissionConfig WHERE CompanyCode = @p0 AND CashDeskCode = @p1", "ND", "N1"))
    End Sub

    <Fact>
    Public Sub FindForDestinationTakesTheCompanyFtpForTheCentralAndTheStoredConfigOtherwise()
        ' Company FD has FTP enabled. CEN is its central desk, SHOP uses FTP, and OTHER has a
        ' stored network config.
        inst.GData("INSERT INTO Company (Code, FtpEnabled, FtpHost, FtpUser, FtpPassword) VALUES (@p0, 1, @p1, @p2, @p3)", "FD", "127.0.0.1", "ftpuser", "ftppw")
        inst.GData("INSERT INTO CashDesk (CompanyCode, Code, Label, UseFtp, Central) VALUES ('FD', 'CEN', 'Central', 0, 1), ('FD', 'SHOP', 'Shop', 1, 0), ('FD', 'OTHER', 'Other', 0, 0)")
        Dim stored As New GTransmissionConfig
        stored.CompanyCode.Value = "FD"
        stored.CashDeskCode.Value = "OTHER"
        stored.Current = GDeclaration.ECurrentTransmission.ECTNetwork
        stored.NetworkPath.Value = "/srv/other"
        Assert.True(stored.AddNew(True))

        Dim shop = GData.GDataProxy.GetCashDesk(S("FD"), S("SHOP"))
        Dim tc As New GTransmissionConfig
        ' When the destination is the central desk and the source desk uses FTP, the company's FTP
        ' host, user and password are used, while the cash desk code stays SHOP.
        Assert.True(GTransmissionConfig.FindForDestination(shop, GData.GDataProxy.GetCentral("FD"), tc))
        Assert.True(tc.UseFTP.Value)
        Assert.Equal("127.0.0.1", tc.NetworkPath.Value)
        Assert.Equal("ftpuser", tc.UserModem.Value)
        Assert.Equal("ftppw", tc.Password.Value)
        Assert.Equal("SHOP", tc.CashDeskCode.Value)

        tc = New GTransmissionConfig
        Assert.True(GTransmissionConfig.FindForDestination(shop, GData.GDataProxy.GetCashDesk(S("FD"), S("OTHER")), tc))
        Assert.False(tc.UseFTP.Value)
        Assert.Equal("/srv/other", tc.NetworkPath.Value)
        Assert.Equal("OTHER", tc.CashDeskCode.Value)
        ' A destination of Nothing makes the finder return False.
        Assert.False(GTransmissionConfig.FindForDestination(shop, Nothing, New GTransmissionConfig))
    End Sub

    <Fact>
    Public Sub DeleteAllTransmissionConfigEmptiesTheCompanyOnly()
        For Each key In {"DA/D1", "DA/D2", "DB/D1"}
            Dim tc As New GTransmissionConfig
            tc.CompanyCode.Value = key.Split("/"c)(0)
            tc.CashDeskCode.Value = key.Split("/"c)(1)
            tc.Current = GDeclaration.ECurrentTransmission.ECTModem
            Assert.True(tc.AddNew(True))
        Next
        ' Only company DA is emptied; the DB row must survive.
        Assert.True(GT.DeleteAllTransmissionConfig(S("DA"), True))
        Assert.Equal(0L, inst.Trans("SELECT COUNT(*) FROM TransmissionConfig WHERE CompanyCode = @p0", "DA"))
        Assert.Equal(1L, inst.Trans("SELECT COUNT(*) FROM TransmissionConfig WHERE CompanyCode = @p0", "DB"))
    End Sub

    <Fact>
    Public Sub CashDeskListsCarryTheTransmissionMethodOfTheirConfig()
        inst.GData("INSERT INTO CashDesk (CompanyCode, Code, Label, NetworkPath) VALUES ('CL', 'M', 'Master', NULL), ('CL', 'A', 'Desk A', NULL), ('CL', 'B', 'Desk B', '/srv/b'), ('CL', 'X', 'Desk X', NULL), ('CL', 'Y', 'Desk Y', NULL), ('CL', 'Z', 'Desk Z', NULL)")
        ' A, B and Z have TFunction 2 under master M, and X has TFunction 1.
        inst.GData("INSERT INTO Transmission (CompanyCode, Code, TFunction, Master_CompanyCode, Master_Code) VALUES ('CL', 'A', 2, 'CL', 'M'), ('CL', 'B', 2, 'CL', 'M'), ('CL', 'X', 1, 'CL', 'M'), ('CL', 'Z', 2, 'CL', 'M')")
        For Each kv In {Tuple.Create("A", GDeclaration.ECurrentTransmission.ECTModem), Tuple.Create("X", GDeclaration.ECurrentTransmission.ECTMail)}
            Dim tc As New GTransmissionConfig
            tc.CompanyCode.Value = "CL"
            tc.CashDeskCode.Value = kv.Item1
            tc.Current = kv.Item2
            Assert.True(tc.AddNew(True))
        Next

        Dim gd As New GCollectionGCashDeskList
        Assert.True(GT.GetGDCashDesks(S("CL"), S("M"), gd))
        ' GetGDCashDesks lists the TFunction 2 desks. A takes Modem from its config, B takes
        ' Network from its GData path, and Z has neither, so it shows ECTNone.
        Assert.Equal({"A:ECTModem:Desk A", "B:ECTNetwork:Desk B", "Z:ECTNone:Desk Z"},
                     gd.Cast(Of GCashDeskList).Select(Function(c) c.CashDeskCode.Value & ":" & c.TMethod.ToString() & ":" & c.CashDeskLabel.Value).ToArray())

        Dim all As New GCollectionGCashDeskList
        Assert.True(GT.GetAllConfiguredCashDesks(S("CL"), S("M"), all))
        ' The configured list has X, which has a config, and leaves out Z, which has no config and
        ' no path. Both lists are compared in order.
        Assert.Equal({"A:ECTModem", "B:ECTNetwork", "X:ECTMail"},
                     all.Cast(Of GCashDeskList).Select(Function(c) c.CashDeskCode.Value & ":" & c.TMethod.ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub TransactionCommitsOrRollsBackAndQueryCountsRows()
        Dim q As String = "SELECT CashDeskCode FROM TransmissionState WHERE CashDeskCode LIKE 'TX%'"
        Dim rs As GMDBResultSet = Nothing, n As Integer
        ' The first pass rolls back TXR, and the second commits TXC, so the query finds only one
        ' row.
        For Each commit In {False, True}
            Assert.True(GT.BeginTransaction())
            Dim ts As New GTransmissionState
            ts.CashDeskCode.Value = If(commit, "TXC", "TXR")
            Assert.True(ts.AddNew(False))
            Assert.True(GT.EndTransaction(commit))
        Next
        Assert.True(GT.ExecuteQueryWithResult(q, rs, n))
        Assert.Equal(1, n)
        Assert.Equal("TXC", rs.rdoColumns("CashDeskCode").Value)
    End Sub

    <Fact>
    Public Sub LogKeepsTheLast200LinesAndResets()
        GT.InitLogFile(True)
        GT.ResetLog()
        For i As Integer = 1 To 205
            GT.LogMessage("line " & i)
        Next
        GT.LogSkipLine()
        Dim lines = GT.GetLogText().Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.Equal("line 7", lines(0))
        Assert.Equal("line 205", lines(198))
        Assert.Equal(201, lines.Length)
        ' The log file on disk still holds the first line that was dropped from the in-memory
        ' text.
        Assert.Contains("line 1" & vbCrLf, File.ReadAllText(inst.P("Local", "Log", "TransmissionLast.log")))
        GT.ResetLog()
        Assert.Equal("", GT.GetLogText())
    End Sub

    <Fact>
    Public Sub ScrubCashDeskKillsTheOtherCashDesksShiftFilesAndMarksThemRubbed()
        ' Shift files live under Data\DB\<company>\<day>, one per cash desk. OWN is the desk to
        ' keep, and OTH is the other one.
        Dim dir As String = inst.P("Data", "DB", "SB", "20240801")
        Directory.CreateDirectory(dir)
        For Each f In {"SB-U1-M1-OWN-1.mdb", "SB-U1-M1-OTH-1.mdb"}
            File.WriteAllText(Path.Combine(dir, f), "")
        Next
        NewAccountState("SB", "S1", "OWN", #2024-08-01#)
        NewAccountState("SB", "S2", "OTH", #2024-08-01#)
        ' S3 is moved to position 2, which has no shift file, yet it must still be marked as
        ' rubbed.
        Dim gone = NewAccountState("SB", "S3", "OTH", #2024-08-01#)
        gone.PositionNumber = 2
        Assert.True(gone.Update(True))

        ' The scrub deletes the other desk's file and sets Rub on S2 and S3, while OWN's file and
        ' S1 are left as they were.
        Assert.True(GT.ScrubCashDesk(S("SB"), S("OWN")))
        Assert.True(File.Exists(Path.Combine(dir, "SB-U1-M1-OWN-1.mdb")))
        Assert.False(File.Exists(Path.Combine(dir, "SB-U1-M1-OTH-1.mdb")))
        Dim st As New GAccountState
        For Each kv In {Tuple.Create("S1", False), Tuple.Create("S2", True), Tuple.Create("S3", True)}
            Assert.True(GT.FindAccountState(S("SB"), S(kv.Item1), st))
            Assert.Equal(kv.Item2, st.Rub.Value)
        Next
    End Sub
End Class
