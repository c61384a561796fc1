Imports System.IO
Imports Xunit
Imports GBasic
Imports GTransmission
Imports GTransmission.GDeclaration
Imports GTransmission.Tests.PartialTransData

''' <summary>Accounting partial export (sender) and import (receiver), one install switching databases.</summary>
Public Class AccountingTransferTests
    Implements IDisposable
    Private ReadOnly inst As TestInstall = TestInstall.Current
    Private ReadOnly GT As GGTransmission = TestInstall.GT
    ''' <summary>
    ''' Paths of two account-schema databases. Export points the GAccount DSN at Sender and Import
    ''' points it at Receiver, so the same transmission object reads from one file and writes into
    ''' the other.
    ''' </summary>
    Private ReadOnly Sender As String
    Private ReadOnly Receiver As String
    ''' <summary>
    ''' Company code passed to every GT call in this class. Rows of company C2 placed in the same
    ''' date range check that export and import keep to this code.
    ''' </summary>
    Private ReadOnly C1 As New GBString With {.Value = "C1"}

    ''' <summary>
    ''' Each test starts with the model files laid out, the WorkTrans and drive folders emptied,
    ''' fresh sender and receiver databases, and no PartialTransDate rows, so the first export of a
    ''' test finds no recorded range.
    ''' </summary>
    Public Sub New()
        Models(inst)
        ClearFolder(inst.P("Data", "WorkTrans"))
        ClearFolder(inst.P("Drive"))
        Sender = inst.P("Data", "ga-sender.db")
        Receiver = inst.P("Data", "ga-receiver.db")
        CreateDb(Sender, AccountSchema)
        CreateDb(Receiver, AccountSchema)
        ' The sender's VersionNumber carries a trailing space and the receiver's does not. The
        ' imports below are expected to succeed with that difference.
        Row(Sender, "Geski", "VersionNumber", "7.1 ")
        Row(Receiver, "Geski", "VersionNumber", "7.1")
        ' With PartialTransDate empty, GetDatesFromPTD in Export leaves start null on the first
        ' round, which triggers the ten-day default there.
        inst.Trans("DELETE FROM PartialTransDate")
    End Sub

    ''' <summary>
    ''' Writes one cash state of company C1. status is the raw integer the export filters on, and
    ''' sent is the BAlreadySent flag that MarkAndSaveAccounting sets once the session has been
    ''' exported.
    ''' </summary>
    Private Sub CashState(ByVal db As String, ByVal ref As String, ByVal status As Integer, ByVal day As Date, ByVal user As String, ByVal sent As Integer)
        Row(db, "CashState", "CompanyCode", "C1", "InternalRef", ref, "Status", status, "AccountingDate", SqlDate(day), "UserCode", user, "BAlreadySent", sent)
    End Sub

    ''' <summary>The sender's export: dates, transfer file, archive, then marking.</summary>
    Private Function Export(ByVal zip As String) As GBDate
        ' GetDatesFromPTD fills start and end from the company's PartialTransDate row. end is
        ' returned so the caller can compare it with the TransmissionDate stored by marking.
        Dim start As New GBDate, [end] As New GBDate
        UseDsn("GAccount", Sender)
        Assert.True(GT.InitGA(C1))
        GT.GetDatesFromPTD(C1, ETypeOfTransmission.ETOTPartAccount, start, [end])
        ' Nothing recorded yet: the host picks the start of the first range.
        If start.IsNull Then start.Value = Today.AddDays(-10)
        ' Order matters: build the transfer base, archive it to the zip path, then mark. The zip
        ' path decides which import mode finds it: the WorkTrans folder for local mode, the drive
        ' for disk mode.
        Assert.Equal(EFunctionReturn.EFROk, GT.CreateAccountingPEBase(C1, start, [end]))
        Assert.True(GT.BasicZipImportExport("", zip, False))
        Dim ptd As New GPartialTransDate
        GT.FindPartialTransDate(C1, ETypeOfTransmission.ETOTPartAccount, ptd)
        ' Marking runs only after the archive exists. It sets BAlreadySent on the exported
        ' sessions and saves end in PartialTransDate, which is added on the first call and updated
        ' on the second.
        Assert.True(GT.MarkAndSaveAccounting(C1, ptd, start, [end]))
        Return [end]
    End Function

    ''' <summary>
    ''' Repoints the DSN and re-runs InitGA before importing, so GT works on the receiver. abortFile
    ''' is filled with the archive's path when the import refuses it.
    ''' </summary>
    Private Function Import(ByVal mode As ETransMode) As EFunctionReturn
        Dim abortFile As String = ""
        UseDsn("GAccount", Receiver)
        Assert.True(GT.InitGA(C1))
        Return GT.ImportBaseInAccounting(mode, C1, abortFile)
    End Function

    <Fact>
    Public Sub ValidatedCashStatesGoFromOneAccountingDatabaseToAnother()
        ' CS1 (status 64) and CS3 (status 192) are exported and marked; CS2 (status 0) is not.
        ' That gives the count of 2 sent rows checked after round 1.
        CashState(Sender, "CS1", 64, Today.AddDays(-3), "U1", 0)
        CashState(Sender, "CS2", 0, Today.AddDays(-3), "U2", 0)
        CashState(Sender, "CS3", 192, Today.AddDays(-2), "NEW", 0)
        Row(Sender, "SaleOperation", "CompanyCode", "C1", "CashState_InternalRef", "CS1", "InternalRef", "SO1", "TicketQuantity", 2, "Amount", 12.5, "BInvoice", 1)
        Row(Sender, "SaleOperationInvoice", "SaleOperation_CompanyCode", "C1", "SaleOperation_CashStateRef", "CS1", "SaleOperation_InternalRef", "SO1", "Invoice_CompanyCode", "C1", "Invoice_Code", "F001")
        Row(Sender, "PaymentOperation", "CompanyCode", "C1", "CashState_InternalRef", "CS1", "InternalRef", "PO1", "Amount", 12.5, "OperationDate", SqlDate(Today.AddDays(-3).AddHours(10.25)))
        Row(Sender, "Stock", "CashState_CompanyCode", "C1", "CashState_InternalRef", "CS3", "PaperCompanyCode", "C1", "PaperCode", "PAPER", "InternalRef", "ST1", "StartNum", 1, "EndNum", 50)
        Row(Sender, "SaleCancel", "SCashState_InternalRef", "CS1", "SaleInternalRef", "SO1", "CCashState_InternalRef", "CS3", "CancelInternalRef", "SC1", "NumTicket", 7)
        ' Another paper code (Stock) and another internal ref (PaperManagement) beside a live row.
        Row(Sender, "Stock", "CashState_CompanyCode", "C1", "CashState_InternalRef", "CS3", "PaperCompanyCode", "C1", "PaperCode", "PAPER2", "InternalRef", "ST1", "EndNum", 80)
        Row(Sender, "PaperManagement", "CashState_CompanyCode", "C1", "CashState_InternalRef", "CS3", "PaperCompanyCode", "C1", "PaperCode", "PAPER", "InternalRef", "PM2", "EndNum", 20)
        ' Another company's session in the same range, with a child row: not in C1's export.
        Row(Sender, "CashState", "CompanyCode", "C2", "InternalRef", "CS9", "Status", 64, "AccountingDate", SqlDate(Today.AddDays(-3)))
        Row(Sender, "SaleOperation", "CompanyCode", "C2", "CashState_InternalRef", "CS9", "InternalRef", "SO9")
        ' The receiver already holds CS3 (user OLD, sent 1) and a Stock ST1/PAPER row ending at
        ' 10. The import must replace these with the sender's values: NEW, 0 and 50.
        CashState(Receiver, "CS3", 64, Today.AddDays(-2), "OLD", 1)
        Row(Receiver, "Stock", "CashState_CompanyCode", "C1", "CashState_InternalRef", "CS3", "PaperCompanyCode", "C1", "PaperCode", "PAPER", "InternalRef", "ST1", "StartNum", 1, "EndNum", 10)
        Row(Receiver, "PaperManagement", "CashState_CompanyCode", "C1", "CashState_InternalRef", "CS3", "PaperCompanyCode", "C1", "PaperCode", "PAPER", "InternalRef", "PM1", "EndNum", 10)

        ' Round 1: first export (PartialTransDate added), imported from the local WorkTrans folder.
        Dim zip1 = inst.P("Data", "WorkTrans", "GAExp001.zip")
        ' After round 1 the sender has CS1 and CS3 marked and CS2 still unsent. The saved
        ' TransmissionDate equals the returned end.
        Dim end1 = Export(zip1)
        Assert.Equal(2L, Sql(Sender, "SELECT COUNT(*) FROM CashState WHERE BAlreadySent = 1"))
        Assert.Equal(1L, Sql(Sender, "SELECT COUNT(*) FROM CashState WHERE InternalRef = 'CS2' AND BAlreadySent = 0"))
        Assert.Equal(end1.Value.ToString("s"), Stamp(inst.Trans("SELECT TransmissionDate FROM PartialTransDate WHERE CompanyCode = 'C1' AND TFunction = 1")))

        ' A local import deletes the archive it consumed. The disk import in round 2 leaves its
        ' archive on the drive.
        Assert.Equal(EFunctionReturn.EFROk, Import(ETransMode.ETModeLocal))
        Assert.False(File.Exists(zip1))
        ' Only CS1 and CS3 arrive. CS2 is not validated, and CS9 belongs to C2 even though its
        ' date is in range.
        Assert.Equal("CS1,CS3", Sql(Receiver, "SELECT group_concat(InternalRef) FROM (SELECT InternalRef FROM CashState ORDER BY 1)"))
        Assert.Equal("NEW|0", Sql(Receiver, "SELECT UserCode || '|' || BAlreadySent FROM CashState WHERE InternalRef = 'CS3'"))
        Assert.Equal(12.5, Sql(Receiver, "SELECT Amount FROM SaleOperation WHERE InternalRef = 'SO1'"))
        Assert.Equal("F001", Sql(Receiver, "SELECT Invoice_Code FROM SaleOperationInvoice WHERE SaleOperation_InternalRef = 'SO1'"))
        ' The payment time of 10:15 (10.25 hours) must survive the transfer exactly, not only the
        ' day.
        Assert.Equal(Today.AddDays(-3).AddHours(10.25), Sql(Receiver, "SELECT OperationDate FROM PaymentOperation WHERE InternalRef = 'PO1'"))
        ' ST1 ends with both an updated PAPER row (50) and a separate PAPER2 row (80). Rows that
        ' differ only in PaperCode are kept apart, and PM2 is added beside the receiver's PM1.
        Assert.Equal(50L, Sql(Receiver, "SELECT EndNum FROM Stock WHERE InternalRef = @p0 AND PaperCode = @p1", "ST1", "PAPER"))
        Assert.Equal(80L, Sql(Receiver, "SELECT EndNum FROM Stock WHERE PaperCode = @p0", "PAPER2"))
        Assert.Equal(20L, Sql(Receiver, "SELECT EndNum FROM PaperManagement WHERE InternalRef = @p0", "PM2"))
        Assert.Equal(0L, Sql(Receiver, "SELECT COUNT(*) FROM SaleOperation WHERE CompanyCode = @p0", "C2"))
        Assert.Equal(1L, Sql(Receiver, "SELECT COUNT(*) FROM SaleCancel WHERE NumTicket = 7"))
        ' The import must drop every working table whose name starts with tmp_ before it returns.
        Assert.Equal(0L, Sql(Receiver, "SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmp_%'"))

        ' Round 2: today's session only (PartialTransDate updated), imported from the drive.
        CashState(Sender, "CS4", 65, Today, "U4", 0)
        ' CS4 is dated today with status 65 and is the only validated, unsent session left. After
        ' the import the receiver holds all three sessions.
        Dim zip2 = inst.P("Drive", "GAExp002.zip")
        Dim end2 = Export(zip2)
        Assert.Equal(end2.Value.ToString("s"), Stamp(inst.Trans("SELECT TransmissionDate FROM PartialTransDate WHERE CompanyCode = 'C1' AND TFunction = 1")))
        Assert.Equal(EFunctionReturn.EFROk, Import(ETransMode.ETModeDisk))
        Assert.True(File.Exists(zip2))
        Assert.Equal("CS1,CS3,CS4", Sql(Receiver, "SELECT group_concat(InternalRef) FROM (SELECT InternalRef FROM CashState ORDER BY 1)"))
    End Sub

    <Fact>
    Public Sub AccountingTransferRefusals()
        ' Nothing validated for the company in the range.
        CashState(Sender, "CS2", 0, Today.AddDays(-1), "U2", 0)
        UseDsn("GAccount", Sender)
        Assert.True(GT.InitGA(C1))
        Dim start As New GBDate With {.Value = Today.AddDays(-10)}, [end] As New GBDate With {.Value = Now}
        ' Only CS2, with status 0, exists, so CreateAccountingPEBase refuses with
        ' EFRNoCashStatesValidated. The receiver's import folder, emptied by the constructor, then
        ' gives EFRNoZipFiles.
        Assert.Equal(EFunctionReturn.EFRNoCashStatesValidated, GT.CreateAccountingPEBase(C1, start, [end]))

        ' No archive to import.
        Assert.Equal(EFunctionReturn.EFRNoZipFiles, Import(ETransMode.ETModeLocal))

        ' An archive of another company.
        Dim xfer = inst.P("G7", "Model", "PartialDataTransfer", "GImportExport.mdb")
        ' A transfer database whose OwnerCompany row names C2, in the current season, is archived
        ' onto the drive. Importing it for C1 is refused with EFRWrongCompanyCode, and abortFile
        ' ends with that archive's name.
        CreateDb(xfer, TransferSchema)
        Row(xfer, "OwnerCompany", "CompanyCode", "C2", "SeasonCode", TestInstall.Season, "G7Version", "7.1")
        Dim zip = inst.P("Drive", "GAExp009.zip")
        Assert.True(GT.BasicZipImportExport("", zip, False))
        Dim abortFile As String = ""
        UseDsn("GAccount", Receiver)
        Assert.True(GT.InitGA(C1))
        Assert.Equal(EFunctionReturn.EFRWrongCompanyCode, GT.ImportBaseInAccounting(ETransMode.ETModeDisk, C1, abortFile))
        Assert.EndsWith("GAExp009.zip", abortFile)
    End Sub

    ''' <summary>
    ''' The partial copies both ways, on a model table with a decimal and a binary column (the shipped
    ''' schemas have none), under a culture that writes a comma as decimal separator.
    ''' </summary>
    <Fact>
    Public Sub PartialCopiesWriteDecimalsWithAPointAndBinaryAsNullUnderACommaCulture()
        ' One script with GO separators creates the .jpa file in ModelDB, the model Gtest.mdb and
        ' the sender's Price table, so all three share the decimal and blob columns.
        Dim schema = inst.P("G7", "ModelDB", "CGtest.jpa")
        File.WriteAllText(schema, "CREATE TABLE Price" & vbLf & "(Code nvarchar(10) NULL," & vbLf & " Amount decimal(10,2) NULL," & vbLf & " Pic blob NULL)" & vbLf & "GO" & vbLf)
        CreateDb(inst.P("G7", "modeldb", "Gtest.mdb"), schema)
        CreateDb(Sender, schema)
        ' The source row has the decimal 12.5 and a two-byte blob. Under fr-FR, 12.5 would format
        ' as 12,5.
        Row(Sender, "Price", "Code", "P1", "Amount", 12.5D, "Pic", New Byte() {1, 2})
        Dim xfer = inst.P("Data", "gtest-transfer.db")
        CreateDb(xfer, TransferSchema)
        ' Registers the transfer file under the DSN _TMPTEST and opens a GMDB on it;
        ' CopyDataForPartialTrans writes into that GMDB.
        Dim dsn As New GDsn
        dsn.InitAccess("_TMPTEST", xfer)
        Assert.True(dsn.AddNew(False))
        Dim transfer As New GMDB
        Assert.True(transfer.Init("_TMPTEST"))
        ' The culture is saved before switching, and the Finally block restores it even when an
        ' assertion fails, so later tests on this thread keep their culture.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            ' Export side: GAccount rows into the transfer database, its table made from the script.
            UseDsn("GAccount", Sender)
            Assert.True(GT.InitGA(C1))
            Dim rs As GMDBResultSet = Nothing, n As Integer
            Assert.True(GAccount.GAGlobal.GA.ExecuteQueryWithResult("SELECT * FROM Price", rs, n))
            Assert.True(GT.CopyDataForPartialTrans("Gtest", "Price", rs, transfer))
            ' The copy creates the table Gtest_Price (prefix, underscore, table). The expected
            ' P1|12.5|1 shows the decimal written with a point and the blob written as null.
            Assert.Equal("P1|12.5|1", Sql(xfer, "SELECT Code || '|' || Amount || '|' || (Pic IS NULL) FROM Gtest_Price"))

            ' Import side: transfer rows into GAccount.
            Row(xfer, "Gtest_Price", "Code", "P2", "Amount", 7.25D, "Pic", New Byte() {3})
            ' The P2 row is inserted straight into the transfer table, then read back through DAO,
            ' filtered to P2, so only that row is copied into GAccount.
            Dim dao As New GMDBDAO
            Assert.True(dao.Init(xfer))
            Dim daoRs As DAO.Recordset = Nothing
            Assert.True(dao.ExecuteQueryWithResult("SELECT * FROM Gtest_Price WHERE Code = 'P2'", daoRs, n))
            Assert.True(GT.CopyDataFromPartialTrans(daoRs, "GAccount", "Price"))
            Assert.Equal("P2|7.25|1", Sql(Sender, "SELECT Code || '|' || Amount || '|' || (Pic IS NULL) FROM Price WHERE Code = 'P2'"))
            ' dao is disposed inside the Try, while transfer is disposed in the Finally, so
            ' transfer is closed even if an assertion fails first.
            dao.Dispose()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            transfer.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The sortable "s" format drops fractions of a second, so stored and returned dates are
    ''' compared to the second.
    ''' </summary>
    Private Shared Function Stamp(ByVal o As Object) As String
        Return CDate(o).ToString("s")
    End Function

    ''' <summary>
    ''' Forwards to TestInstall.Sql. Results come back typed as stored, so assertions compare
    ''' against Long, Double, Date or String values.
    ''' </summary>
    Private Shared Function Sql(ByVal db As String, ByVal statement As String, ByVal ParamArray args() As Object) As Object
        Return TestInstall.Sql(db, statement, args)
    End Function
    ''' <summary>The import's WorkTrans differs from Worktrans only by case; removed so that it is one folder again.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the folder with everything in it after each test.
        Directory.Delete(inst.P("Data", "WorkTrans"), True)
    End Sub
End Class
