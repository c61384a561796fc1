' Builds a partial export of one company's validated invoices and then marks those invoices as
' sent. CreatePartialExportBase recreates GImportExport.mdb from the modeldb template and can
' check that invoice numbers have no gaps. It then opens the copy through a temporary DSN and
' copies Invoice plus every linked row from the invoicing (GI) and accounting (GA) databases,
' ending with one OwnerCompany row. MarkAndSave uses the same company, validated status and
' inclusive ValidationDate filter to set BAlreadySent and to record the end date. Run with the
' same arguments, it flags exactly the invoices the export selected.
Imports GBasic


<System.Runtime.InteropServices.ProgId("GMInvoiceSQLPE_NET.GMInvoiceSQLPE")> Public Class GMInvoiceSQLPE
    ''' <summary>
    ''' Returns EFROk only when the template copy, every query, every copy into the partial database
    ''' and the OwnerCompany insert all succeed. EFRNoInvoicesValidated and
    ''' EFRInvoicesNotConsecutive come from the checks on the first query. Every other failure jumps
    ''' to EndFunction and gives EFRBasicError. Both dates are inclusive bounds on ValidationDate.
    ''' </summary>
    Public Function CreatePartialExportBase(ByRef p_companyCode As GBasic.GBString, ByRef pd_startDate As GBasic.GBDate _
            , ByRef pd_endDate As GBasic.GBDate, ByRef pb_checkConsecutive As Boolean) As GDeclaration.EFunctionReturn
        Dim s_sqlstring As String
        Dim b_result As Boolean
        Dim oRs As GBasic.GMDBResultSet = Nothing
        Dim i As Integer
        Dim s_oldCodeInvoice As String
        Dim s_newCodeInvoice As String
        Dim s_seasonCode As New GBasic.GBString
        Dim s_versionGcode As New GBasic.GBString
        Dim GDB_dbPartial As GBasic.GMDB = Nothing
        Dim GDSN_destinationPartial As GBasic.GDsn = Nothing
        Dim s_masterInvoice As String

        'détruire la base déjà existante pour être sur qu'il n'y a aucunes traces de l'ancienne
        On Error Resume Next
        ' Kill raises an error when the file is absent, as on a first export; Resume Next lets
        ' that pass so a missing file does not stop the export.
        Kill(GBasicGBGlobal_definst.GB.G7Path & "\Model\PartialDataTransfer\GImportExport.mdb")
        On Error GoTo 0

        'récupérer une base de modeldb
        b_result = GBasicGBGlobal_definst.GB.CopyFile(GBasicGBGlobal_definst.GB.G7Path & "\modeldb\GImportExport.mdb", GBasicGBGlobal_definst.GB.G7Path & "\Model\PartialDataTransfer\GImportExport.mdb", True)
        ' Without the copied template there is no destination schema, so a failed copy ends the
        ' function with EFRBasicError before any query runs.
        If b_result = False Then GoTo EndFunction

        'verifier la continuité des factures
        s_sqlstring = "SELECT Code FROM Invoice WHERE CompanyCode" & p_companyCode.VBtoSQLEgal()
        s_sqlstring = s_sqlstring & " AND ValidationDate >= " & pd_startDate.DateVBtoSQL(GInvoicingGIGlobal_definst.GI.BaseType)
        s_sqlstring = s_sqlstring & " AND ValidationDate <= " & pd_endDate.DateVBtoSQL(GInvoicingGIGlobal_definst.GI.BaseType)
        s_sqlstring = s_sqlstring & " AND Status =" & GDeclaration.EInvoiceStatus.EISValidated
        ' Sorting by the two-character prefix and then by the rest of the code cast to an integer
        ' gives numeric order within a prefix. FA9 comes before FA10, whereas a text sort would
        ' put FA10 first and break the gap check. GCInt writes the cast in the syntax of the
        ' current base type.
        s_sqlstring = s_sqlstring & " ORDER BY LEFT(CODE,2),"
        s_sqlstring = s_sqlstring & GBasicGBGlobal_definst.GB.SQLConverter.GCInt(GInvoicingGIGlobal_definst.GI.BaseType, "right(rtrim(Code),len(rtrim(Code))- 2)") & " ASC"
        ' The third argument is read afterwards as the number of rows returned, which decides the
        ' empty and single-invoice cases below.
        b_result = GInvoicingGIGlobal_definst.GI.ExecuteQueryWithResult(s_sqlstring, oRs, i)
        If b_result = False Then GoTo EndFunction

        If i > 0 Then 'il y a des factures validées
            If pb_checkConsecutive Then
                ' A lone invoice has no neighbour to compare with, so the check passes and the
                ' export continues.
                If i < 2 Then 'si une seule facture ok
                Else
                    ' Walks the sorted codes as pairs (previous, current). Do...Loop While runs
                    ' the body before testing EOF, which works because at least two rows exist
                    ' here. Pairs whose first two characters differ are not compared, so each
                    ' prefix starts its own sequence: AV0003 followed by FA0001 passes.
                    oRs.MoveFirst()
                    s_oldCodeInvoice = Trim$(oRs.rdoColumns("Code").Value)
                    oRs.MoveNext()
                    Do
                        s_newCodeInvoice = Trim$(oRs.rdoColumns("Code").Value)
                        If Mid$(s_newCodeInvoice, 1, 2) = Mid$(s_oldCodeInvoice, 1, 2) Then
                            ' Mid$ from position 3 with no length takes the whole tail, so FA0012
                            ' gives 0012, which CInt turns into 12. The next code must then be
                            ' exactly 13, so FA0014 returns EFRInvoicesNotConsecutive, and a
                            ' duplicate FA0012 fails as well. A tail that is not a number makes
                            ' CInt raise an error.
                            If CInt(Mid$(s_newCodeInvoice, 3)) <> CInt(Mid(s_oldCodeInvoice, 3)) + 1 Then
                                ' Returning here leaves the fresh copy of GImportExport.mdb on
                                ' disk; no DSN or database object exists yet, so there is nothing
                                ' else to release.
                                Return GDeclaration.EFunctionReturn.EFRInvoicesNotConsecutive
                            End If
                        End If
                        s_oldCodeInvoice = s_newCodeInvoice
                        'avance d'un enregistrement
                        oRs.MoveNext()
                    Loop While oRs.EOF = False
                End If
            End If
        Else  'aucune facture validée dans la plage de date
            ' The empty template copy also stays on disk here, and no DSN has been created yet.
            Return GDeclaration.EFunctionReturn.EFRNoInvoicesValidated
        End If

        'ajout dsn et mdb source(GData) pour copy des données
        GDSN_destinationPartial = New GBasic.GDsn()
        GDB_dbPartial = New GBasic.GMDB()
        ' Every earlier failure has already jumped away, so b_result is True here and this block
        ' always runs.
        If b_result Then
            GDSN_destinationPartial.InitAccess("_TMP", GBasicGBGlobal_definst.GB.G7Path & "\Model\PartialDataTransfer\GImportExport.mdb")
            b_result = GDSN_destinationPartial.AddNew()
            If b_result = False Then GoTo EndFunction
            GDB_dbPartial.Init(GDSN_destinationPartial.Name)
        End If

        Dim RS As GBasic.GMDBResultSet = Nothing

        '-----------------------------------------------------------------------------------------
        'EXPORT From Ginvoicing
        '-----------------------------------------------------------------------------------------
        'data Invoice
        s_sqlstring = "SELECT * FROM Invoice WHERE CompanyCode" & p_companyCode.VBtoSQLEgal()
        s_sqlstring = s_sqlstring & " AND ValidationDate >= " & pd_startDate.DateVBtoSQL(GInvoicingGIGlobal_definst.GI.BaseType)
        s_sqlstring = s_sqlstring & " AND ValidationDate <= " & pd_endDate.DateVBtoSQL(GInvoicingGIGlobal_definst.GI.BaseType)
        s_sqlstring = s_sqlstring & " AND Status =" & GDeclaration.EInvoiceStatus.EISValidated
        ' This SELECT * repeats the filter of the continuity query, so the Invoice rows copied are
        ' exactly the ones counted and checked above.
        b_result = GInvoicingGIGlobal_definst.GI.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction

        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Ginvoicing", "Invoice", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        'data Invoice List
        s_sqlstring = "SELECT Code FROM Invoice WHERE CompanyCode" & p_companyCode.VBtoSQLEgal()
        s_sqlstring = s_sqlstring & " AND ValidationDate >= " & pd_startDate.DateVBtoSQL(GInvoicingGIGlobal_definst.GI.BaseType)
        s_sqlstring = s_sqlstring & " AND ValidationDate <= " & pd_endDate.DateVBtoSQL(GInvoicingGIGlobal_definst.GI.BaseType)
        s_sqlstring = s_sqlstring & " AND Status =" & GDeclaration.EInvoiceStatus.EISValidated
        ' The codes are read again with the same filter; from here on the list stands in for the
        ' company, date and status filter in every linked-table query.
        b_result = GInvoicingGIGlobal_definst.GI.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        ' Builds the IN list shared by every linked-table query, as (a,b,...) with each code
        ' written by VBtoSQL. It is never "()": the earlier check found at least one matching
        ' invoice, with the same filter.
        s_masterInvoice = "("
        Dim bFirstInvoiceList As Boolean = True
        ' One GBString is reused for every code: SQLToVB loads the column value and VBtoSQL gives
        ' it back as a SQL literal.
        Dim s_invoice As New GBasic.GBString
        Do While RS.EOF = False
            ' The flag puts a comma before every code except the first, so there is never a
            ' leading or trailing comma.
            If bFirstInvoiceList Then
                bFirstInvoiceList = False
            Else 'invoiceList
                s_masterInvoice = s_masterInvoice & ","
            End If
            s_invoice.SQLToVB(RS.rdoColumns("Code").Value)
            s_masterInvoice = s_masterInvoice & s_invoice.VBtoSQL()
            RS.MoveNext()
        Loop
        s_masterInvoice = s_masterInvoice & ")"

        'data InvoiceDetail
        s_sqlstring = "SELECT * FROM InvoiceDetail WHERE Invoice_Code IN " & s_masterInvoice
        ' The linked invoicing tables are selected by Invoice_Code alone; the company and date
        ' rules reach them only through the codes in the list.
        b_result = GInvoicingGIGlobal_definst.GI.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Ginvoicing", "InvoiceDetail", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        'data SalePaymentetail
        s_sqlstring = "SELECT * FROM SalePaymentDetail WHERE Invoice_Code IN " & s_masterInvoice
        b_result = GInvoicingGIGlobal_definst.GI.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Ginvoicing", "SalePaymentDetail", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction


        'data informationDetail
        s_sqlstring = "SELECT * FROM InformationDetail WHERE Invoice_Code IN " & s_masterInvoice
        b_result = GInvoicingGIGlobal_definst.GI.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Ginvoicing", "InformationDetail", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        'data InvoiceVoucher
        s_sqlstring = "SELECT * FROM InvoiceVoucher WHERE Invoice_Code IN " & s_masterInvoice
        b_result = GInvoicingGIGlobal_definst.GI.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Ginvoicing", "InvoiceVoucher", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        '-----------------------------------------------------------------------------------------
        '-----------------------------------------------------------------------------------------
        'EXPORT From Gaccount 
        '-----------------------------------------------------------------------------------------
        ' - OrderOperationInvoice
        s_sqlstring = "SELECT * FROM OrderOperationInvoice WHERE Invoice_Code IN " & s_masterInvoice
        ' From here the source is the accounting database (GA) and the first argument of
        ' CopyDataForPartialTrans becomes Gaccount, while the destination stays the same partial
        ' database.
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "OrderOperationInvoice", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        ' - OrderOperation for OrderOperationInvoice
        s_sqlstring = "SELECT OrderOperation.* FROM OrderOperation INNER JOIN OrderOperationInvoice"
        ' Each OrderOperation is matched on the three-part key CompanyCode, CashState_InternalRef
        ' and InternalRef held in the link table. The WHERE keeps only links to exported invoices,
        ' so an operation is returned once per matching link row.
        s_sqlstring = s_sqlstring & " ON (OrderOperation.CompanyCode = OrderOperationInvoice.OrderOperation_CompanyCode"
        s_sqlstring = s_sqlstring & " AND OrderOperation.CashState_InternalRef = OrderOperationInvoice.OrderOperation_CashStateRef"
        s_sqlstring = s_sqlstring & " AND OrderOperation.InternalRef = OrderOperationInvoice.OrderOperation_InternalRef)"
        s_sqlstring = s_sqlstring & " WHERE OrderOperationInvoice.Invoice_Code IN " & s_masterInvoice
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "OrderOperation", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        '----------------------------------------------------------------------
        ' - OrderOperationDiscountInvoice
        s_sqlstring = "SELECT * FROM OrderOperationDiscountInvoice WHERE Invoice_Code IN " & s_masterInvoice
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "OrderOperationDiscountInvoice", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        ' - OrderOperation for OrderOperationDiscountInvoice
        s_sqlstring = "SELECT OrderOperation.* FROM OrderOperation INNER JOIN OrderOperationDiscountInvoice "
        s_sqlstring = s_sqlstring & " ON (OrderOperation.CompanyCode = OrderOperationDiscountInvoice.OrderOperation_CompanyCode"
        s_sqlstring = s_sqlstring & " AND OrderOperation.CashState_InternalRef = OrderOperationDiscountInvoice.OrderOperation_CashStateRef"
        s_sqlstring = s_sqlstring & " AND OrderOperation.InternalRef = OrderOperationDiscountInvoice.OrderOperation_InternalRef)"
        s_sqlstring = s_sqlstring & " WHERE OrderOperationDiscountInvoice.Invoice_Code IN " & s_masterInvoice
        ' OrderOperation is copied a second time, now through the discount link table. An
        ' operation linked both ways is returned by both queries and passed to
        ' CopyDataForPartialTrans in each.
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "OrderOperation", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        '----------------------------------------------------------------------
        ' - PaymentOperationInvoice
        s_sqlstring = "SELECT * FROM PaymentOperationInvoice WHERE Invoice_Code IN " & s_masterInvoice
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "PaymentOperationInvoice", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        '----------------------------------------------------------------------

        ' - PaymentOperation for OrderOperationInvoice
        s_sqlstring = "SELECT PaymentOperation.* FROM PaymentOperation INNER JOIN PaymentOperationInvoice"
        s_sqlstring = s_sqlstring & " ON (PaymentOperation.CompanyCode = PaymentOperationInvoice.PaymentOperation_CompanyCode"
        s_sqlstring = s_sqlstring & " AND PaymentOperation.CashState_InternalRef = PaymentOperationInvoice.PaymentOperation_CashStateRef"
        s_sqlstring = s_sqlstring & " AND PaymentOperation.InternalRef = PaymentOperationInvoice.PaymentOperation_InternalRef)"
        s_sqlstring = s_sqlstring & " WHERE PaymentOperationInvoice.Invoice_Code IN " & s_masterInvoice
        ' PaymentOperation follows the same three-part key pattern through the PaymentOperation_
        ' columns; unlike orders and sales, payments have only this one link table here.
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction

        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "PaymentOperation", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        '----------------------------------------------------------------------

        ' - SaleOperationInvoice
        s_sqlstring = "SELECT * FROM SaleOperationInvoice WHERE Invoice_Code IN " & s_masterInvoice
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "SaleOperationInvoice", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        ' - SaleOperation for OrderOperationInvoice
        s_sqlstring = "SELECT SaleOperation.* FROM SaleOperation INNER JOIN SaleOperationInvoice"
        s_sqlstring = s_sqlstring & " ON (SaleOperation.CompanyCode = SaleOperationInvoice.SaleOperation_CompanyCode"
        s_sqlstring = s_sqlstring & " AND SaleOperation.CashState_InternalRef = SaleOperationInvoice.SaleOperation_CashStateRef"
        s_sqlstring = s_sqlstring & " AND SaleOperation.InternalRef = SaleOperationInvoice.SaleOperation_InternalRef)"
        s_sqlstring = s_sqlstring & " WHERE SaleOperationInvoice.Invoice_Code IN " & s_masterInvoice
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "SaleOperation", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction
        '----------------------------------------------------------------------

        ' - SaleOperationDiscountInvoice
        s_sqlstring = "SELECT * FROM SaleOperationDiscountInvoice WHERE Invoice_Code IN " & s_masterInvoice
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "SaleOperationDiscountInvoice", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction
        ' - SaleOperation for OrderOperationDiscountInvoice

        s_sqlstring = "SELECT SaleOperation.* FROM SaleOperation INNER JOIN SaleOperationDiscountInvoice"
        s_sqlstring = s_sqlstring & " ON (SaleOperation.CompanyCode = SaleOperationDiscountInvoice.SaleOperation_CompanyCode"
        s_sqlstring = s_sqlstring & " AND SaleOperation.CashState_InternalRef = SaleOperationDiscountInvoice.SaleOperation_CashStateRef"
        s_sqlstring = s_sqlstring & " AND SaleOperation.InternalRef = SaleOperationDiscountInvoice.SaleOperation_InternalRef)"
        s_sqlstring = s_sqlstring & " WHERE SaleOperationDiscountInvoice.Invoice_Code IN " & s_masterInvoice
        ' As with OrderOperation, a sale operation linked through both SaleOperationInvoice and
        ' SaleOperationDiscountInvoice is passed to the copy twice.
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, RS, i)
        If b_result = False Then GoTo EndFunction
        'Copy Data
        b_result = GGlobal.GTI.CopyDataForPartialTrans("Gaccount", "SaleOperation", RS, GDB_dbPartial)
        If b_result = False Then GoTo EndFunction

        'Alimenter la table OWNER pour avoir la saison ainsi que les différenciations GSALE et GMAN selon saison 
        s_sqlstring = "SELECT VersionNumber FROM Ixnorel"
        ' oRs, no longer needed for the continuity check, is reused here; the row count alone
        ' decides whether OwnerCompany is written.
        b_result = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(s_sqlstring, oRs, i)
        ' If Ixnorel returns no row, control falls through to EndFunction and the result is
        ' EFRBasicError, even though the data was copied.
        If i > 0 Then
            ' Only the first row's VersionNumber is used; the season is GB's active season at
            ' export time, not a value read from the exported invoices.
            oRs.MoveFirst()
            'saison
            s_seasonCode.Value = GBasicGBGlobal_definst.GB.ActiveSeasonCode
            'version OnSale
            s_versionGcode.Value = Trim$(oRs.rdoColumns("VersionNumber").Value)

            ' The row goes into the partial database through GDB_dbPartial, not into the source
            ' databases; each value is written as a SQL literal by GBString.VBtoSQL.
            s_sqlstring = "INSERT INTO OwnerCompany (CompanyCode, SeasonCode, G7Version)"
            s_sqlstring = s_sqlstring & " VALUES(" & p_companyCode.VBtoSQL
            s_sqlstring = s_sqlstring & ", " & s_seasonCode.VBtoSQL
            s_sqlstring = s_sqlstring & ", " & s_versionGcode.VBtoSQL
            s_sqlstring = s_sqlstring & ")"

            b_result = GDB_dbPartial.ExecuteQuery(s_sqlstring)
            ' A failed insert jumps to EndFunction, which releases the DSN and returns
            ' EFRBasicError.
            If b_result Then
            Else
                GoTo EndFunction
            End If

            ' Success releases the database object and removes the temporary DSN before returning;
            ' the exported file itself stays in Model\PartialDataTransfer.
            GDB_dbPartial.Dispose()
            GDSN_destinationPartial.Delete()
            'si on arrive ici, tout c'est bien passé 
            Return GDeclaration.EFunctionReturn.EFROk
        End If
' Every GoTo lands here, including jumps made before the DSN and database objects exist, hence the
' Nothing checks; the copied database file is left on disk on each failure.
EndFunction:
        'si on arrive ici, il y eu une erreur quelques part 
        If GDB_dbPartial Is Nothing = False Then GDB_dbPartial.Dispose()
        If GDSN_destinationPartial Is Nothing = False Then GDSN_destinationPartial.Delete()
        Return GDeclaration.EFunctionReturn.EFRBasicError
    End Function
    ''' <summary>
    ''' Sets BAlreadySent to True on every validated invoice of the company whose ValidationDate
    ''' falls within the inclusive range, using the export's own filter. It then stores pd_endDate
    ''' as the company's transmission date in p_partialTransDate. The returned Boolean is the result
    ''' of the last step that ran.
    ''' </summary>
    Public Function MarkAndSave(ByRef p_companyCode As GBasic.GBString, ByRef p_partialTransDate As GPartialTransDate _
            , ByRef pd_startDate As GBasic.GBDate, ByRef pd_endDate As GBasic.GBDate) As Boolean
        Dim s_sqlstring As String
        Dim b_result As Boolean
        Dim o_GBBoolean As GBasic.GBBoolean

        o_GBBoolean = New GBasic.GBBoolean
        o_GBBoolean.Value = True

        'GMT pour empêcher une refacture  
        s_sqlstring = "UPDATE Invoice SET BAlreadySent=" & o_GBBoolean.VBtoSQL(GInvoicingGIGlobal_definst.GI.BaseType)
        ' The filter is a subquery on Invoice itself, so the UPDATE touches exactly the codes the
        ' export selection returns for the same arguments.
        s_sqlstring = s_sqlstring & " WHERE Code IN ("
        s_sqlstring = s_sqlstring & "SELECT Code FROM Invoice WHERE CompanyCode" & p_companyCode.VBtoSQLEgal()
        s_sqlstring = s_sqlstring & " AND ValidationDate >= " & pd_startDate.DateVBtoSQL(GInvoicingGIGlobal_definst.GI.BaseType)
        s_sqlstring = s_sqlstring & " AND ValidationDate <= " & pd_endDate.DateVBtoSQL(GInvoicingGIGlobal_definst.GI.BaseType)
        s_sqlstring = s_sqlstring & " AND Status =" & CStr(GDeclaration.EInvoiceStatus.EISValidated)
        s_sqlstring = s_sqlstring & ")"

        ' The tracking record changes only after the UPDATE succeeded; a failed UPDATE returns
        ' False with nothing recorded.
        b_result = GInvoicingGIGlobal_definst.GI.ExecuteQuery(s_sqlstring)

        ' An empty CompanyCode is taken to mean the record was never stored. It then gets the
        ' company, the ETOTPartInvoice type and the end date and is inserted with AddNew;
        ' otherwise only the date is replaced and Update is called.
        If b_result Then
            'marque la date de fin de l'export 
            If p_partialTransDate.CompanyCode.Value = "" Then
                p_partialTransDate.CompanyCode.Value = p_companyCode.Value
                p_partialTransDate.TFunction = GDeclaration.ETypeOfTransmission.ETOTPartInvoice
                p_partialTransDate.TransmissionDate.Value = pd_endDate.Value
                b_result = p_partialTransDate.AddNew(True)
            Else
                p_partialTransDate.TransmissionDate.Value = pd_endDate.Value
                b_result = p_partialTransDate.Update(True)
            End If
        End If

        MarkAndSave = b_result
    End Function
End Class
