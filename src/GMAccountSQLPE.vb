' Exports one company's cash sessions for a date range into a fresh Access transfer database, then
' marks those sessions as sent. CreatePartialExportBase copies the model file over the transfer
' file and registers it as a temporary data source. It then copies the matching CashState rows and
' every child table keyed to those sessions through GGlobal.GTI.CopyDataForPartialTrans, and
' writes one OwnerCompany row. MarkAndSave runs separately and must use the same company and
' dates. It flags the sessions in the central base and records the end date in the partial
' transmission record.
Option Strict Off
Option Explicit On
Public Class GMAccountSQLPE
    ''' <summary>
    ''' Builds the transfer database from the model file and fills it with the company's sessions of
    ''' the date range and their child rows. Returns EFROk, EFRNoCashStatesValidated when the company
    ''' has no matching session, or EFRBasicError on any failed step.
    ''' </summary>
    Public Function CreatePartialExportBase(ByRef p_companyCode As GBasic.GBString, ByRef pd_startDate As GBasic.GBDate, ByRef pd_endDate As GBasic.GBDate) As GDeclaration.EFunctionReturn
        ' Holds the outcome of each step; any False jumps to ExitFunction, which releases what was
        ' opened and returns EFRBasicError.
        Dim lb_ret As Boolean 'Function call result
        ' Reused as the row count of every query, not only the CashState ones.
        Dim ll_nbOfCashState As Integer
        Dim lo_PartialTransDate As GBasic.GDsn
        Dim lo_MDBExport As GBasic.GMDB
        Dim ls_sql As String
        Dim lo_rdocashState As GBasic.GMDBResultSet
        Dim lrs_rdoResultResult As GBasic.GMDBResultSet
        Dim lo_VersionNumber As New GBasic.GBString
        Dim lo_SeasonCode As New GBasic.GBString
        Dim ls_cashStateInternalRefSQLIN As String


        ' Errors are ignored so that a missing transfer file from an earlier run does not stop the
        ' export.
        On Error Resume Next
        Kill(GBasicGBGlobal_definst.GB.G7Path & "\Model\PartialDataTransfer\GImportExport.mdb")
        On Error GoTo 0

        ' The transfer file is always rebuilt from the empty model, so rows from an earlier export
        ' never mix with this one.
        lb_ret = GBasicGBGlobal_definst.GB.CopyFile(GBasicGBGlobal_definst.GB.G7Path & "\modeldb\GImportExport.mdb", GBasicGBGlobal_definst.GB.G7Path & "\Model\PartialDataTransfer\GImportExport.mdb", True)
        If Not lb_ret Then GoTo ExitFunction


        ' s'il y a des caisses
        ls_sql = "SELECT InternalRef FROM Cashstate" & _
                    " WHERE CompanyCode" & p_companyCode.VBtoSQLEgal
        ls_sql = ls_sql & " AND AccountingDate >= " & pd_startDate.DateVBtoSQL(GAccountGAGlobal_definst.GA.BaseType)
        ls_sql = ls_sql & " AND AccountingDate <= " & pd_endDate.DateVBtoSQL(GAccountGAGlobal_definst.GA.BaseType)
        ' The accepted ranges are 64 to 126 and 192 to 254: a Status of 80 or 200 passes, while
        ' 130 or 255 does not.
        ls_sql = ls_sql & " AND ((Status >= 64"
        ls_sql = ls_sql & " AND Status < 127"
        ls_sql = ls_sql & ") OR (Status >= 192"
        ls_sql = ls_sql & " AND Status < 255))"
        ' This only counts the sessions; no data is copied from this result set.
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lrs_rdoResultResult, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        ' S'il n'y a pas de cashstate validée
        If ll_nbOfCashState <= 0 Then
            CreatePartialExportBase = GDeclaration.EFunctionReturn.EFRNoCashStatesValidated
            Exit Function
        End If

        '*** CREATION DU PARTIAL TRANSDATE DE BASE DANS LA MDB ***
        lo_PartialTransDate = New GBasic.GDsn
        lo_MDBExport = New GBasic.GMDB

        ' Création du GDsn PartialTransDate
        If lb_ret Then
            ' The transfer file is registered as a temporary data source named from "_TMP", and
            ' the export connection opens it by that source's name.
            lo_PartialTransDate.InitAccess("_TMP", GBasicGBGlobal_definst.GB.G7Path & "\Model\PartialDataTransfer\GImportExport.mdb")
            lb_ret = lo_PartialTransDate.AddNew(False)
            If Not lb_ret Then GoTo ExitFunction
            lo_MDBExport.Init(lo_PartialTransDate.Name)
        End If


        '============================================== CATEGORIE 1 =============================================
        lo_rdocashState = Nothing

        ' -- cashState
        ls_sql = "SELECT * FROM CashState" & _
                 " WHERE CompanyCode" & p_companyCode.VBtoSQLEgal
        ls_sql = ls_sql & " AND AccountingDate >= " & pd_startDate.DateVBtoSQL(GAccountGAGlobal_definst.GA.BaseType)
        ls_sql = ls_sql & " AND AccountingDate <= " & pd_endDate.DateVBtoSQL(GAccountGAGlobal_definst.GA.BaseType)
        ' The bit-6 test is written per driver. Access has no bitwise AND in this form, so it uses
        ' integer division: Status 80 gives 80 \ 64 = 1, and 1 mod 2 = 1, so it is selected.
        ' Status 130 gives 2, and 2 mod 2 = 0, so it is skipped. Other drivers use Status & 64,
        ' where 200 & 64 = 64.
        If GAccountGAGlobal_definst.GA.BaseType = GBasic.GDeclaration.EDBDriverType.EDBDTAccess Then
            ls_sql = ls_sql & " AND (Status \ 64) mod 2 = 1" '1/64 => 64 = 2^6 => exportée
        Else
            ls_sql = ls_sql & " AND Status & 64= 64"
        End If

        ' Exported sessions are chosen by company, date range and bit 6.
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        ' The first argument names the source base, the second the table, and the rows of the
        ' result set are written through the export connection.
        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "CashState", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        ' Mise à jour de la requete de récupération des cashstate pour toutes les tables filles
        ls_cashStateInternalRefSQLIN = "(SELECT InternalRef FROM CashState" & _
                 " WHERE CompanyCode" & p_companyCode.VBtoSQLEgal
        ls_cashStateInternalRefSQLIN = ls_cashStateInternalRefSQLIN & " AND AccountingDate >= " & pd_startDate.DateVBtoSQL(GAccountGAGlobal_definst.GA.BaseType)
        ls_cashStateInternalRefSQLIN = ls_cashStateInternalRefSQLIN & " AND AccountingDate <= " & pd_endDate.DateVBtoSQL(GAccountGAGlobal_definst.GA.BaseType)
        If GAccountGAGlobal_definst.GA.BaseType = GBasic.GDeclaration.EDBDriverType.EDBDTAccess Then
            ls_cashStateInternalRefSQLIN = ls_cashStateInternalRefSQLIN & " AND (Status \ 64) mod 2 = 1" '1/64 => 64 = 2^6 => exportée
        Else
            ls_cashStateInternalRefSQLIN = ls_cashStateInternalRefSQLIN & " AND Status & 64= 64"
        End If
        ls_cashStateInternalRefSQLIN = ls_cashStateInternalRefSQLIN & ")"

        ' --  Stock
        ls_sql = "SELECT * FROM Stock WHERE CashState_InternalRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "Stock", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        '--- Gestion papier
        ls_sql = "SELECT * FROM PaperManagement WHERE CashState_InternalRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "PaperManagement", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        ' -- CreditnoteTemposki
        ls_sql = "SELECT * FROM CreditTemposki WHERE CashState_InternalRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "CreditTemposki", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        ' -- SError
        ls_sql = "SELECT * FROM SErrors WHERE SCashState_InternalRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "SErrors", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        ' -- RecycleKeycard
        ls_sql = "SELECT * FROM RecycledKeycard WHERE SCashState_InternalRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "RecycledKeycard", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        ' -- PaymentOperation 
        ls_sql = "SELECT * FROM PaymentOperation WHERE CashState_InternalRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "PaymentOperation", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction
        '--- Paymentmoreinfo
        ls_sql = "SELECT * FROM PaymentMoreInfo" & _
                 " WHERE  PaymentOperation_CashStateRef IN " & ls_cashStateInternalRefSQLIN

        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction
        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "PaymentMoreInfo", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        ' -- PaymentOperationInvoice
        ls_sql = "SELECT * FROM PaymentOperationInvoice" & _
                " WHERE PaymentOperation_CashStateRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "PaymentOperationInvoice", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        '--- saleoperation
        ls_sql = "SELECT * FROM SaleOperation WHERE CashState_InternalRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "SaleOperation", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction
        ' -- SaleMoreInfo 
        ls_sql = "SELECT * FROM SaleMoreInfo" & _
                " WHERE SaleOperation_CashStateRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "SaleMoreInfo", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        ' -- SaleOperationInvoice
        ls_sql = "SELECT * FROM SaleOperationInvoice" & _
                " WHERE SaleOperation_CashStateRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "SaleOperationInvoice", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        ' -- SaleOperationDiscountInvoice
        ls_sql = "SELECT * FROM SaleOperationDiscountInvoice " & _
                " WHERE SaleOperation_CashStateRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "SaleOperationDiscountInvoice", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        ' -- OrderOperation
        ls_sql = "SELECT * FROM OrderOperation " & _
               " WHERE CashState_InternalRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "OrderOperation", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        ' -- OrderMoreInfo
        ls_sql = "SELECT * FROM OrderMoreInfo " & _
               " WHERE OrderOperation_CashStateRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "OrderMoreInfo", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        '-- OrderOperationInvoice
        ls_sql = "SELECT * FROM  OrderOperationInvoice" & _
                " WHERE OrderOperation_CashStateRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "OrderOperationInvoice", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        '-- OrderOperationDiscountInvoice
        ls_sql = "SELECT * FROM OrderOperationDiscountInvoice " & _
                " WHERE OrderOperation_CashStateRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "OrderOperationDiscountInvoice", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        '-- SaleCancel
        ls_sql = "SELECT * FROM SaleCancel " & _
                " WHERE CCashState_InternalRef IN " & ls_cashStateInternalRefSQLIN
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lo_rdocashState, ll_nbOfCashState)
        If Not lb_ret Then GoTo ExitFunction

        lb_ret = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "SaleCancel", lo_rdocashState, lo_MDBExport)
        If Not lb_ret Then GoTo ExitFunction

        '--- VersionNumber
        ls_sql = "SELECT VersionNumber FROM Geski"
        ' Only the row count decides what happens next. If no Geski row comes back, control falls
        ' through to ExitFunction and the call reports EFRBasicError even though every table was
        ' copied.
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(ls_sql, lrs_rdoResultResult, ll_nbOfCashState)
        If ll_nbOfCashState > 0 Then
            lrs_rdoResultResult.MoveFirst()
            ' The season code comes from the global active season, not from the exported sessions.
            lo_SeasonCode.Value = GBasicGBGlobal_definst.GB.ActiveSeasonCode
            ' The version is trimmed before it is stored in the export.
            lo_VersionNumber.Value = Trim(lrs_rdoResultResult.rdoColumns("VersionNumber").Value)

            ls_sql = "INSERT INTO OwnerCompany (CompanyCode, SeasonCode, G7Version)"
            ' VBtoSQL renders each value as an SQL literal for the insert into the transfer
            ' database.
            ls_sql = ls_sql & " VALUES(" & p_companyCode.VBtoSQL & ", " & lo_SeasonCode.VBtoSQL & ", " & lo_VersionNumber.VBtoSQL & ")"
            lb_ret = lo_MDBExport.ExecuteQuery(ls_sql)
            If Not lb_ret Then GoTo ExitFunction

            ' Libération
            lo_MDBExport.Dispose()
            lo_PartialTransDate.Delete(False)

            ' EFROk is returned only on this path, after the OwnerCompany row has been written.
            CreatePartialExportBase = GDeclaration.EFunctionReturn.EFROk
            Exit Function
        End If

' Shared exit for all failures. Either object may still be Nothing if the failure came before it
' was created, so each one is checked before release.
ExitFunction:
        ' Libération
        If lo_MDBExport IsNot Nothing Then lo_MDBExport.Dispose()
        If lo_PartialTransDate IsNot Nothing Then lo_PartialTransDate.Delete(False)
        CreatePartialExportBase = GDeclaration.EFunctionReturn.EFRBasicError
    End Function

    ''' <summary>
    ''' Sets BAlreadySent on the company's sessions in the date range, then stores or updates the
    ''' partial transmission record with the end date. It returns False if the update or the record
    ''' save fails. The session filter uses the Status ranges of the count query in
    ''' CreatePartialExportBase, not the bit-6 test used for copying.
    ''' </summary>
    Public Function MarkAndSave(ByRef p_companyCode As GBasic.GBString, ByRef p_partialTransDate As GPartialTransDate, ByRef pd_startDate As GBasic.GBDate, ByRef pd_endDate As GBasic.GBDate) As Boolean
        Dim lb_ret As Boolean
        ' The flag is wrapped in a GBBoolean so that VBtoSQL can render it in the form the active
        ' driver expects.
        Dim lo_BAlreadySent As New GBasic.GBBoolean
        Dim ls_sql As String

        '--- Marquage dans la MDB centrale
        '  On appelle la fonction MarkCashStatesForTrans non publique qui va marquer les cashstates
        '  comme exportées dans la base centrale (la publique le faisait aussi aprés avoir exporté vers la base destination)

        lo_BAlreadySent.Value = True

        ls_sql = "UPDATE CashState SET BAlreadySent=" & lo_BAlreadySent.VBtoSQL(GAccountGAGlobal_definst.GA.BaseType)
        ' The update selects its rows through an IN subquery on InternalRef, built from the same
        ' company, date and status conditions as the export count.
        ls_sql = ls_sql & " WHERE InternalRef IN ("
        ls_sql = ls_sql & "SELECT InternalRef FROM Cashstate" & _
                " WHERE CompanyCode" & p_companyCode.VBtoSQLEgal
        ls_sql = ls_sql & " AND AccountingDate >= " & pd_startDate.DateVBtoSQL(GAccountGAGlobal_definst.GA.BaseType)
        ls_sql = ls_sql & " AND AccountingDate <= " & pd_endDate.DateVBtoSQL(GAccountGAGlobal_definst.GA.BaseType)
        'Optimisation requete 29/03/2010, Request ID 7369
        'la condition "Cashstate.Status > 31" n'est plus supportée par MDAC 2.7 et entraine une erreur ODBC
        ls_sql = ls_sql & " AND ((Status >= 64"
        ls_sql = ls_sql & " AND Status < 127"
        ls_sql = ls_sql & ") OR (Status >= 192"
        ' The closing parenthesis here ends both the status group and the IN subquery.
        ls_sql = ls_sql & " AND Status < 255)))"

        ' When this update fails, the transmission record is left untouched and False is returned.
        lb_ret = GAccountGAGlobal_definst.GA.ExecuteQuery(ls_sql)

        If lb_ret Then
            ' An empty CompanyCode is taken to mean the record has never been stored. The company
            ' and the account transmission type are then filled in and the record is added;
            ' otherwise only its date is changed and it is updated.
            If p_partialTransDate.CompanyCode.Value = "" Then
                ' Mise à jour du partial TransDate
                p_partialTransDate.CompanyCode.Value = p_companyCode.Value
                p_partialTransDate.TFunction = GDeclaration.ETypeOfTransmission.ETOTPartAccount
                ' The transmission date is the end of the exported range, not the time of the
                ' call.
                p_partialTransDate.TransmissionDate.Value = pd_endDate.Value
                lb_ret = p_partialTransDate.AddNew(True)
            Else
                p_partialTransDate.TransmissionDate.Value = pd_endDate.Value
                lb_ret = p_partialTransDate.Update(True)
            End If
        End If

        ' This returns the result of the central update, or of the record save when that step ran.
        MarkAndSave = lb_ret
    End Function
End Class
