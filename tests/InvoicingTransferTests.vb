Imports System.IO
Imports Xunit
Imports GBasic
Imports GTransmission
Imports GTransmission.GDeclaration
Imports GTransmission.Tests.PartialTransData

''' <summary>Invoicing partial export (sender) and import (receiver), one install switching databases.</summary>
Public Class InvoicingTransferTests
    Implements IDisposable
    Private ReadOnly inst As TestInstall = TestInstall.Current
    Private ReadOnly GT As GGTransmission = TestInstall.GT
    ''' <summary>
    ''' The invoicing export and import each use both a GInvoicing and a GAccount database, so every
    ''' side has one of each.
    ''' </summary>
    Private ReadOnly SendGI, SendGA, RecvGI, RecvGA As String
    Private ReadOnly C1 As New GBString With {.Value = "C1"}

    Public Sub New()
        Models(inst)
        ClearFolder(inst.P("Data", "WorkTrans"))
        ClearFolder(inst.P("Drive"))
        SendGI = inst.P("Data", "gi-sender.db") : SendGA = inst.P("Data", "ga-sender.db")
        RecvGI = inst.P("Data", "gi-receiver.db") : RecvGA = inst.P("Data", "ga-receiver.db")
        For Each db In {SendGI, RecvGI}
            CreateDb(db, InvoiceSchema)
        Next
        For Each db In {SendGA, RecvGA}
            CreateDb(db, AccountSchema)
            Row(db, "Geski", "VersionNumber", "7.1")
        Next
        ' The sender's Ixnorel VersionNumber has a leading space. The round trip is expected to
        ' succeed anyway.
        Row(SendGA, "Ixnorel", "VersionNumber", " 7.1")
        inst.Trans("DELETE FROM PartialTransDate")
    End Sub

    ''' <summary>
    ''' Writes one invoice of company C1. status is the raw value the export filters on, and sent is
    ''' BAlreadySent.
    ''' </summary>
    Private Sub Invoice(ByVal db As String, ByVal code As String, ByVal status As Integer, ByVal day As Date, ByVal amount As Double, ByVal comment As String, ByVal sent As Integer)
        Row(db, "Invoice", "CompanyCode", "C1", "Code", code, "Status", status, "ValidationDate", SqlDate(day), "InvoiceAmount", amount, "Comment", comment, "BAlreadySent", sent)
    End Sub

    ''' <summary>
    ''' Both DSNs are repointed before InitGI and InitGA run, so GT works on the chosen side's pair
    ''' of files.
    ''' </summary>
    Private Sub UseDatabases(ByVal gi As String, ByVal ga As String)
        UseDsn("GInvoicing", gi)
        UseDsn("GAccount", ga)
        Assert.True(GT.InitGI(C1))
        Assert.True(GT.InitGA(C1))
    End Sub

    <Fact>
    Public Sub ValidatedInvoicesGoFromOneInvoicingDatabaseToAnother()
        ' FA1 and FA2 (status 1) are exported and marked, FA3 (status 0) is not. This gives
        ' FA1,FA2 as the sent codes after marking.
        Invoice(SendGI, "FA1", 1, Today.AddDays(-2), 100, "first", 0)
        Invoice(SendGI, "FA2", 1, Today.AddDays(-1), 50, "new", 0)
        Invoice(SendGI, "FA3", 0, Today.AddDays(-1), 70, "draft", 0)
        Row(SendGI, "InvoiceDetail", "CompanyCode", "C1", "Invoice_Code", "FA1", "Num", 1, "Label", "Pass", "Quantity", 2, "Amount", 100, "OperationDate", SqlDate(Today.AddDays(-2).AddHours(9)))
        Row(SendGI, "SalePaymentDetail", "CompanyCode", "C1", "Invoice_Code", "FA1", "Num", 1, "Amount", 100)
        Row(SendGI, "InvoiceVoucher", "CompanyCode", "C1", "Invoice_Code", "FA2", "Voucher", "V7")
        ' The sender's SO1 (amount 100, BInvoice 1) is linked to FA1. The receiver's SO1 (90, 0)
        ' must come out as 100.0|1.
        Row(SendGA, "SaleOperation", "CompanyCode", "C1", "CashState_InternalRef", "CS1", "InternalRef", "SO1", "Amount", 100, "BInvoice", 1)
        Row(SendGA, "SaleOperationInvoice", "SaleOperation_CompanyCode", "C1", "SaleOperation_CashStateRef", "CS1", "SaleOperation_InternalRef", "SO1", "Invoice_CompanyCode", "C1", "Invoice_Code", "FA1")
        ' Another company's validated invoice in the range, with a detail row: not in C1's export.
        Row(SendGI, "Invoice", "CompanyCode", "C2", "Code", "FB7", "Status", 1, "ValidationDate", SqlDate(Today.AddDays(-1)))
        Row(SendGI, "InvoiceDetail", "CompanyCode", "C2", "Invoice_Code", "FB7", "Num", 1)
        ' The receiver's older FA2 (40, old, sent 1) must be overwritten with new, 50.0 and sent
        ' 0.
        Invoice(RecvGI, "FA2", 1, Today.AddDays(-1), 40, "old", 1)
        Row(RecvGA, "SaleOperation", "CompanyCode", "C1", "CashState_InternalRef", "CS1", "InternalRef", "SO1", "Amount", 90, "BInvoice", 0)

        ' Sender: export, archive, marking.
        Dim start As New GBDate, [end] As New GBDate
        UseDatabases(SendGI, SendGA)
        GT.GetDatesFromPTD(C1, ETypeOfTransmission.ETOTPartInvoice, start, [end])
        If start.IsNull Then start.Value = Today.AddDays(-10)
        ' The PartialTransDate row used here has TFunction 2. The one checked after marking must
        ' hold end to the second.
        Assert.Equal(EFunctionReturn.EFROk, GT.CreateInvoicingPEBase(C1, start, [end], True))
        Dim zip = inst.P("Data", "WorkTrans", "GIExp001.zip")
        Assert.True(GT.BasicZipImportExport("", zip, False))
        Dim ptd As New GPartialTransDate
        GT.FindPartialTransDate(C1, ETypeOfTransmission.ETOTPartInvoice, ptd)
        Assert.True(GT.MarkAndSaveInvoicing(C1, ptd, start, [end]))
        Assert.Equal("FA1,FA2", TestInstall.Sql(SendGI, "SELECT group_concat(Code) FROM (SELECT Code FROM Invoice WHERE BAlreadySent = 1 ORDER BY 1)"))
        Assert.Equal([end].Value.ToString("s"), CDate(inst.Trans("SELECT TransmissionDate FROM PartialTransDate WHERE CompanyCode = 'C1' AND TFunction = 2")).ToString("s"))

        ' Receiver: import from the local WorkTrans folder.
        Dim abortFile As String = ""
        ' A local import reads from WorkTrans and deletes the archive afterwards. It also leaves
        ' no tmp_ tables in either receiver database.
        UseDatabases(RecvGI, RecvGA)
        Assert.Equal(EFunctionReturn.EFROk, GT.ImportBaseInInvoicing(ETransMode.ETModeLocal, C1, abortFile))
        Assert.False(File.Exists(zip))
        Assert.Equal("FA1,FA2", TestInstall.Sql(RecvGI, "SELECT group_concat(Code) FROM (SELECT Code FROM Invoice ORDER BY 1)"))
        Assert.Equal("new|50.0|0", TestInstall.Sql(RecvGI, "SELECT Comment || '|' || InvoiceAmount || '|' || BAlreadySent FROM Invoice WHERE Code = 'FA2'"))
        Assert.Equal(Today.AddDays(-2).AddHours(9), TestInstall.Sql(RecvGI, "SELECT OperationDate FROM InvoiceDetail WHERE Invoice_Code = 'FA1' AND Num = 1"))
        Assert.Equal(1L, TestInstall.Sql(RecvGI, "SELECT COUNT(*) FROM SalePaymentDetail WHERE Invoice_Code = 'FA1'"))
        Assert.Equal(0L, TestInstall.Sql(RecvGI, "SELECT COUNT(*) FROM InvoiceDetail WHERE CompanyCode = @p0", "C2"))
        Assert.Equal("V7", TestInstall.Sql(RecvGI, "SELECT Voucher FROM InvoiceVoucher WHERE Invoice_Code = 'FA2'"))
        Assert.Equal("100.0|1", TestInstall.Sql(RecvGA, "SELECT Amount || '|' || BInvoice FROM SaleOperation WHERE InternalRef = 'SO1'"))
        Assert.Equal("FA1", TestInstall.Sql(RecvGA, "SELECT Invoice_Code FROM SaleOperationInvoice WHERE SaleOperation_InternalRef = 'SO1'"))
        Assert.Equal(0L, TestInstall.Sql(RecvGI, "SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmp_%'"))
        Assert.Equal(0L, TestInstall.Sql(RecvGA, "SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmp_%'"))
    End Sub

    <Fact>
    Public Sub InvoicingTransferRefusals()
        Dim start As New GBDate With {.Value = Today.AddDays(-10)}, [end] As New GBDate With {.Value = Now}
        UseDatabases(SendGI, SendGA)
        ' Nothing validated in the range.
        Invoice(SendGI, "FA1", 0, Today.AddDays(-1), 10, "", 0)
        ' Only the draft FA1 exists, so the export refuses with EFRNoInvoicesValidated.
        Assert.Equal(EFunctionReturn.EFRNoInvoicesValidated, GT.CreateInvoicingPEBase(C1, start, [end], True))

        ' A code missing in the prefix's sequence (FA9, FA10, FA12 in numeric order; FB1 starts its own).
        Invoice(SendGI, "FA9", 1, Today.AddDays(-2), 10, "", 0)
        Invoice(SendGI, "FA10", 1, Today.AddDays(-2), 10, "", 0)
        Invoice(SendGI, "FA12", 1, Today.AddDays(-1), 10, "", 0)
        Invoice(SendGI, "FB1", 1, Today.AddDays(-1), 10, "", 0)
        ' In numeric order FA9, FA10, FA12 leave FA11 missing, so the export fails even though FB1
        ' alone starts a complete sequence.
        Assert.Equal(EFunctionReturn.EFRInvoicesNotConsecutive, GT.CreateInvoicingPEBase(C1, start, [end], True))

        ' A model file that lacks a table to copy (invoices, then payment operations).
        TestInstall.Sql(inst.P("G7", "modeldb", "Ginvoicing.mdb"), "DROP TABLE Invoice")
        ' With Invoice dropped from the model GInvoicing file the export gives EFRBasicError. The
        ' model is rebuilt before dropping PaymentOperation from the model GAccount file, so the
        ' second failure comes only from that table.
        Assert.Equal(EFunctionReturn.EFRBasicError, GT.CreateInvoicingPEBase(C1, start, [end], False))
        CreateDb(inst.P("G7", "modeldb", "Ginvoicing.mdb"), InvoiceSchema)
        TestInstall.Sql(inst.P("G7", "modeldb", "Gaccount.mdb"), "DROP TABLE PaymentOperation")
        Assert.Equal(EFunctionReturn.EFRBasicError, GT.CreateInvoicingPEBase(C1, start, [end], False))

        ' No archive on the drive, then an archive of another season.
        Dim abortFile As String = ""
        ' The drive is empty at first, giving EFRNoZipFiles. The archive added next has season
        ' S23, which differs from TestInstall.Season, and is refused with its path in abortFile.
        UseDatabases(RecvGI, RecvGA)
        Assert.Equal(EFunctionReturn.EFRNoZipFiles, GT.ImportBaseInInvoicing(ETransMode.ETModeDisk, C1, abortFile))
        Dim xfer = inst.P("G7", "Model", "PartialDataTransfer", "GImportExport.mdb")
        CreateDb(xfer, TransferSchema)
        Row(xfer, "OwnerCompany", "CompanyCode", "C1", "SeasonCode", "S23", "G7Version", "7.1")
        Assert.True(GT.BasicZipImportExport("", inst.P("Drive", "GIExp009.zip"), False))
        Assert.Equal(EFunctionReturn.EFRWrongSeasonCode, GT.ImportBaseInInvoicing(ETransMode.ETModeDisk, C1, abortFile))
        Assert.EndsWith("GIExp009.zip", abortFile)

        ' An archive without OwnerCompany.
        CreateDb(xfer, InvoiceSchema)
        ' The transfer file now has the invoice schema and no OwnerCompany table, so the local
        ' import fails with EFRBasicError rather than a company or season refusal.
        Assert.True(GT.BasicZipImportExport("", inst.P("Data", "WorkTrans", "GIExp010.zip"), False))
        Assert.Equal(EFunctionReturn.EFRBasicError, GT.ImportBaseInInvoicing(ETransMode.ETModeLocal, C1, abortFile))
    End Sub
    ''' <summary>The import's WorkTrans differs from Worktrans only by case; removed so that it is one folder again.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the folder with everything in it after each test.
        Directory.Delete(inst.P("Data", "WorkTrans"), True)
    End Sub
End Class
