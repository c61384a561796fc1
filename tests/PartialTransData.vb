Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The test's own data for the partial transfers: table definitions (names and columns only, the
''' type follows from the column name), the databases and model files made from them, and the DSN
''' switch between a sender and a receiver database.
''' </summary>
Public NotInheritable Class PartialTransData
    Public Shared ReadOnly AccountTables() As String = {
        "CashState:CompanyCode InternalRef UserCode CashDeskCode CashDeskModelCode CreationDate PositionNumber AccountingDate NumFirstTicket NumLastTicket StartCash StartCashCurrency StartCashRemark Status FirstAdjustTransaction BAlreadySent",
        "PaymentOperation:CompanyCode CashState_InternalRef InternalRef TransactionCode OperationType OperationDate PaymentTypeCode MainCurrencyCode Amount Difference CurrencyCode CurrencyAmount ContractCustomerCompanyCode ContractCustomerCode Voucher ClientCompanyCode ClientCode",
        "SaleOperation:CompanyCode CashState_InternalRef InternalRef CashDeskCode CashDeskModelCode UserCode TransactionCode OperationType TicketCompanyCode TicketCode TicketMinUnit TicketUsage TicketQuantity MainCurrencyCode TicketPrice Amount Difference CurrencyCode CurrencyTicketPrice CurrencyAmount RateTax DiscountRate PriceGroupCompanyCode PriceGroupCode ContractCustomerCompanyCode ContractCustomerCode Voucher ClientCompanyCode ClientCode OrderCompanyCode OrderCode StartValidityDate EndValidityDate RealNumberOfPrinted RealNumberOfDuplicate NumFirstTicket NumControlTicket BMoreInfo BInvoice BDiscount TaxAmount MSaleOperation_CompanyCode MSaleOperation_CashStateRef MSaleOperation_InternalRef",
        "OrderOperation:CompanyCode CashState_InternalRef InternalRef CashDeskCode CashDeskModelCode UserCode TransactionCode OperationType MOrderOperation_CompanyCode MOrderOperation_CashStateRef MOrderOperation_InternalRef PaymentOperation_CompanyCode PaymentOperation_CashStateRef PaymentOperation_InternalRef OperationDate TicketCompanyCode TicketCode TicketMinUnit TicketUsage TicketQuantity MainCurrencyCode TicketPrice Amount Difference CurrencyCode CurrencyTicketPrice CurrencyAmount RateTax DiscountRate PriceGroupCompanyCode PriceGroupCode ContractCustomerCompanyCode ContractCustomerCode Voucher ClientCompanyCode ClientCode OrderCompanyCode OrderCode StartValidityDate EndValidityDate NumControlTicket BMoreInfo BInvoice BDiscount TaxAmount",
        "SaleMoreInfo:SaleOperation_CompanyCode SaleOperation_CashStateRef SaleOperation_InternalRef InternalRef MoreInfoCompanyCode MoreInfoCode Info Quantity NumOrder",
        "Stock:CashState_CompanyCode CashState_InternalRef PaperCompanyCode PaperCode InternalRef StartNum EndNum Quantity NoPrintedQuantity NPPQRemark",
        "PaperManagement:CashState_CompanyCode CashState_InternalRef PaperCompanyCode PaperCode InternalRef StartNum EndNum Quantity",
        "PaymentMoreInfo:PaymentOperation_CompanyCode PaymentOperation_CashStateRef PaymentOperation_InternalRef InternalRef MoreInfoCompanyCode MoreInfoCode Info",
        "OrderMoreInfo:OrderOperation_CompanyCode OrderOperation_CashStateRef OrderOperation_InternalRef InternalRef MoreInfoCompanyCode MoreInfoCode Info Quantity NumOrder",
        "SaleOperationInvoice:SaleOperation_CompanyCode SaleOperation_CashStateRef SaleOperation_InternalRef Invoice_CompanyCode Invoice_Code",
        "OrderOperationInvoice:OrderOperation_CompanyCode OrderOperation_CashStateRef OrderOperation_InternalRef Invoice_CompanyCode Invoice_Code",
        "PaymentOperationInvoice:PaymentOperation_CompanyCode PaymentOperation_CashStateRef PaymentOperation_InternalRef Invoice_CompanyCode Invoice_Code",
        "SaleOperationDiscountInvoice:SaleOperation_CompanyCode SaleOperation_CashStateRef SaleOperation_InternalRef Invoice_CompanyCode Invoice_Code",
        "OrderOperationDiscountInvoice:OrderOperation_CompanyCode OrderOperation_CashStateRef OrderOperation_InternalRef Invoice_CompanyCode Invoice_Code",
        "CreditTemposki:CompanyCode CashState_InternalRef InternalRef TransactionCode OperationDate CardNumber BarCode Credit",
        "SaleCancel:SCashState_InternalRef SaleInternalRef CCashState_InternalRef CancelInternalRef NumTicket",
        "SErrors:CompanyCode SCashState_InternalRef InternalRef ErrorInternalRef ErrorDate TransactionCode TicketNumber Source PrinterCode PrinterTypeCode PrinterLabel ErrorCode Label",
        "RecycledKeycard:CompanyCode SCashState_InternalRef InternalRef SerialNumber RecycledDate"}
    Public Shared ReadOnly InvoiceTables() As String = {
        "Invoice:CompanyCode Code IType Comment ExternalRef CreationDate StartDate EndDate InvoiceDate ValidationDate PaymentDate IrrecoverableDate Status Edit Irrecoverable CurrencyCode SaveSaleAmount DetailAmount SalePayDetailAmount TermPayDetailAmount InvoiceAmount TaxAmount SaleAmount AdjustmentAmount InvoiceAmountTotal PaymentAmountTotal CreditAmount CreditAmountRest ContractDiscount ExtraDiscount EDComment PartialPayment PPComment DetailPresentation TotalsPresentation Rollup MoreInfo PriceGroup Group_CompanyCode Group_Type Group_Code ContractCustomer_CompanyCode ContractCustomer_Code Report InformationAmount TaxInformationAmount Adjustment LimitVoucher IDateMode BAlreadySent",
        "InvoiceDetail:CompanyCode Invoice_Code Num IDType AccountingDate OperationDate Reference Label Quantity UnitPrice TaxRate Amount Voucher PriceGroup_CompanyCode PriceGroup_Code",
        "SalePaymentDetail:CompanyCode Invoice_Code Num AccountingDate OperationDate PaymentTypeCode Label Amount Voucher",
        "InformationDetail:CompanyCode Invoice_Code Num IDType InformationDate Reference Label Quantity UnitPrice TaxRate Amount Voucher Adjustment",
        "InvoiceVoucher:CompanyCode Invoice_Code Voucher ContractCustomer_CompanyCode ContractCustomer_Code Group_CompanyCode Group_Code"}
    Public Shared ReadOnly VersionTables() As String = {"Geski:VersionNumber", "Ixnorel:VersionNumber"}
    Public Shared ReadOnly OwnerTable() As String = {"OwnerCompany:CompanyCode SeasonCode G7Version"}

    ''' <summary>An SQL Server type picked from the column name.</summary>
    Private Shared Function ColType(ByVal c As String) As String
        If c.EndsWith("Date") Then Return "datetime"
        If Regex.IsMatch(c, "^B[A-Z]") Then Return "bit"
        If Regex.IsMatch(c, "(Amount|Price|Cash|Credit|Rate)$") Then Return "float"
        If Regex.IsMatch(c, "^Num|(Status|Number|Quantity|Num|Type|Usage|Unit|Order)$") Then Return "int"
        Return "nvarchar(20)"
    End Function

    Private Shared Iterator Function Defs(ByVal tables As IEnumerable(Of String)) As IEnumerable(Of Tuple(Of String, String()))
        For Each t In tables
            Dim p = t.Split(":"c)
            Yield Tuple.Create(p(0), p(1).Split(" "c))
        Next
    End Function

    ''' <summary>Creates an SQLite file holding the tables (replaced when it exists).</summary>
    Public Shared Sub CreateDb(ByVal file As String, ByVal ParamArray tableSets()() As String)
        If IO.File.Exists(file) Then IO.File.Delete(file)
        Dim script = String.Join(";", From d In Defs(tableSets.SelectMany(Function(s) s))
                                      Select "CREATE TABLE " & d.Item1 & " (" & String.Join(", ", d.Item2.Select(Function(c) c & " " & ColType(c))) & ")")
        TestInstall.RunScript(file, script)
    End Sub

    ''' <summary>A plain C&lt;name&gt;.jpa script: one CREATE TABLE ... GO block per table.</summary>
    Public Shared Sub WriteJpa(ByVal file As String, ByVal tables() As String)
        Dim sb As New Text.StringBuilder
        For Each d In Defs(tables)
            sb.AppendLine("CREATE TABLE " & d.Item1).AppendLine("(")
            sb.AppendLine(String.Join("," & vbCrLf, d.Item2.Select(Function(c) " " & c & " " & ColType(c) & " NULL")))
            sb.AppendLine(")").AppendLine("GO")
        Next
        IO.File.WriteAllText(file, sb.ToString())
    End Sub

    ''' <summary>INSERT of one row: Row(db, "T", "Col1", v1, "Col2", v2, ...).</summary>
    Public Shared Sub Row(ByVal db As String, ByVal table As String, ByVal ParamArray colValues() As Object)
        Dim cols As New List(Of String), vals As New List(Of Object)
        For i As Integer = 0 To colValues.Length - 1 Step 2
            cols.Add(CStr(colValues(i)))
            vals.Add(colValues(i + 1))
        Next
        TestInstall.Sql(db, "INSERT INTO " & table & " (" & String.Join(",", cols) & ") VALUES (" &
                        String.Join(",", Enumerable.Range(0, cols.Count).Select(Function(i) "@p" & i)) & ")", vals.ToArray())
    End Sub

    ''' <summary>A date as the databases store it.</summary>
    Public Shared Function SqlDate(ByVal value As Date) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>Lays out the model files under G7Path (modeldb, ModelDB) once per install.</summary>
    Public Shared Sub Models(ByVal inst As TestInstall)
        Directory.CreateDirectory(inst.P("G7", "ModelDB"))
        Directory.CreateDirectory(inst.P("Data", "WorkTrans"))
        CreateDb(inst.P("G7", "modeldb", "GImportExport.mdb"), OwnerTable)
        CreateDb(inst.P("G7", "modeldb", "Gaccount.mdb"), AccountTables)
        WriteJpa(inst.P("G7", "ModelDB", "CGaccount.jpa"), AccountTables)
        CreateDb(inst.P("G7", "modeldb", "Ginvoicing.mdb"), InvoiceTables)
        WriteJpa(inst.P("G7", "ModelDB", "CGinvoicing.jpa"), InvoiceTables)
    End Sub

    ''' <summary>Points the DSN (an SQL Server DSN, as installed) at another database file.</summary>
    Public Shared Sub UseDsn(ByVal dsnName As String, ByVal file As String)
        Dim dsn As New GBasic.GDsn
        dsn.InitSQLServer(dsnName, file)
        dsn.AddNew(True)
    End Sub

    Public Shared Sub ClearFolder(ByVal folder As String)
        For Each f In Directory.GetFiles(folder) : IO.File.Delete(f) : Next
    End Sub
End Class
