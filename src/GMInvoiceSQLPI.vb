Option Explicit On
Imports GGCLient
Imports GSale.GDeclaration
Imports GBasic.GDeclaration

''' <summary>
''' This class imports partial data transfer packages into the invoicing (GI) and accounting (GA)
''' databases. COM clients create it under the ProgID given here.
''' </summary>
<System.Runtime.InteropServices.ProgId("GMInvoiceSQLPI_NET.GMInvoiceSQLPI")> Public Class GMInvoiceSQLPI
    ''' <summary>
    ''' Imports every GIExp*.zip package found in the source folder, in the order Dir$ lists them.
    ''' It returns EFROk when all packages succeed and EFRNoZipFiles when none match. It returns
    ''' EFRUserCancel when the removable drive stays unreachable, and EFRBasicError when the folder
    ''' cannot be read or a zip fails to unpack. Otherwise it returns the result for the first
    ''' package that fails. ps_abortFile receives the full path of the package where processing
    ''' stopped and is left untouched on success.
    ''' </summary>
    Public Function ImportBase(ByRef p_transmissionMode As GDeclaration.ETransMode, ByRef p_companyCode As GBasic.GBString, ByRef ps_abortFile As String) As EFunctionReturn

        ' sDrive is both the folder that gets listed and the prefix of every package path built
        ' below, so it has to end with a separator. A mode value that matches neither Case leaves
        ' it at this initial value, and the shared DirIsAccessible check after the Select Case
        ' then decides the outcome with that value.
        Dim sDrive As String = ""
        ' l_Dir first holds the search pattern. It is then overwritten by each bare file name Dir$
        ' returns, and after the loop it holds the value that ended the enumeration. It is not
        ' read again after that.
        Dim l_Dir As String
        ' IDrive is created only in disk mode, and only when the first DirIsAccessible test fails.
        ' On every other path it stays unassigned and is never touched.
        Dim IDrive As GBasic.GDrive
        ' iter indexes coll_Files from 1 upward. The same index selects the path handed to the
        ' unzip call, the update call, Kill and ps_abortFile, so the file named in ps_abortFile is
        ' the package whose step failed.
        Dim iter As Short
        ' coll_Files holds full paths as strings, in the order Dir$ returned them. Being a VB
        ' Collection, it is indexed from 1, and Add is called without a key, so every name Dir$
        ' reports becomes its own entry.
        Dim coll_Files As New Collection
        ' lFR holds the result of UpdateFromGImportExport for the current package only. Each
        ' package overwrites it, and it becomes the function result only for the first package
        ' that does not return EFROk.
        Dim lFR As EFunctionReturn
        ' bUnziped is assigned from the unzip call before it is read in every pass, so its True
        ' start value never decides anything. With zero packages it is never read at all.
        Dim bUnziped As Boolean = True

        ' p_transmissionMode is passed ByRef but is only read, here and in the deletion test
        ' inside the loop, so the caller's value is never changed. The two branches differ in
        ' where packages are looked for and, later, in whether a package is deleted after a
        ' successful import.
        Select Case p_transmissionMode
            ' Disk mode uses GB.Drive as the folder itself. No subfolder is appended, so packages
            ' are looked for directly at that location.
            Case ETransMode.ETModeDisk
                ' In removable drive mode, a drive that is not readable gets a second check
                ' through GDrive before the method gives up with EFRUserCancel.
                sDrive = GBasicGBGlobal_definst.GB.Drive
                ' The False argument matches the one passed in the shared check after the Select
                ' Case, so both calls test the folder the same way. When this first test passes,
                ' the GDrive fallback is skipped entirely and the shared check runs next.
                If Not GBasicGBGlobal_definst.GB.DirIsAccessible(sDrive, False) Then
                    IDrive = New GBasic.GDrive
                    IDrive.Value = GBasicGBGlobal_definst.GB.Drive
                    ' Only when IsAccessible also returns False does the method give up. In that
                    ' case no package has been listed, ps_abortFile keeps whatever the caller put
                    ' in it, and the caller gets EFRUserCancel instead of EFRBasicError. The
                    ' caller can therefore tell an unavailable drive from a folder that cannot be
                    ' read.
                    If Not IDrive.IsAccessible(False, True, False) Then
                        ImportBase = EFunctionReturn.EFRUserCancel
                        Exit Function
                    End If

                End If
            ' Local mode reads from the WorkTrans subfolder of GB.GPath. For example, GPath
            ' "D:\App" gives the folder "D:\App\WorkTrans\" and, further down, the pattern
            ' "D:\App\WorkTrans\GIExp*.zip".
            Case ETransMode.ETModeLocal
                ' File names are appended to this folder directly, so the trailing backslash is
                ' required. In disk mode GB.Drive is used as it stands, so it must end with a
                ' separator as well.
                sDrive = GBasicGBGlobal_definst.GB.GPath & "\WorkTrans\"
        End Select
        ' Both modes meet here. An unreadable folder returns EFRBasicError before any file is
        ' touched.
        If GBasicGBGlobal_definst.GB.DirIsAccessible(sDrive, False) Then
            ' The pattern matches any name that starts with GIExp and ends with .zip, for example
            ' GIExp001.zip. The folder part comes from sDrive unchanged, so the same string serves
            ' both modes.
            l_Dir = sDrive & "GIExp*.zip"
            ' Dir$ returns bare file names, hence the folder prefix when adding. All names are
            ' collected before any import, so the unzips and deletions below cannot disturb the
            ' enumeration that the argument-less Dir$() continues.
            l_Dir = Dir$(l_Dir, FileAttribute.Normal)
            ' Dir$ returns an empty string once no name is left, which ends the loop. When the
            ' folder has no match, the very first call already returns it, coll_Files stays empty,
            ' and the method later reports EFRNoZipFiles.
            While l_Dir <> ""
                ' Each entry joins the folder and the bare name. For example, sDrive "D:\" and
                ' name "GIExp1.zip" give "D:\GIExp1.zip". The unzip call, the update call, Kill
                ' and ps_abortFile all receive this full path.
                coll_Files.Add(sDrive & l_Dir)
                ' Dir$ with no argument continues the search that was started with the pattern
                ' above. A Dir$ call with a new pattern inside this loop would restart the
                ' enumeration on that pattern, so nothing between the two calls may use Dir$.
                l_Dir = Dir$()
            End While
        Else
            ' In disk mode this can be reached when the GDrive test passed but DirIsAccessible
            ' still reports the folder as unreadable. ps_abortFile is left unchanged, because no
            ' package has been chosen yet.
            ImportBase = EFunctionReturn.EFRBasicError
            Exit Function
        End If

        ' Count is taken once, when the For loop starts. Packages that appear in the folder during
        ' the run are not listed, so they wait for the next call.
        If coll_Files.Count > 0 Then
            ' Collection indexes start at 1. Because iter is a Short, more than 32767 packages
            ' would overflow it.
            For iter = 1 To coll_Files.Count
                ' Unzipping and updating alternate package by package, because the update reads
                ' from a single fixed file.
                bUnziped = GGlobal.MCopyGD.BasicUnZipImportExport(coll_Files(iter))
                ' A package that fails to unpack stops the run before UpdateFromGImportExport is
                ' called for it. Neither database is touched for that package, and packages listed
                ' after it are not opened.
                If bUnziped Then
                    ' Each package is imported in its own transactions. A later failure does not
                    ' undo packages already imported.
                    lFR = UpdateFromGImportExport(p_companyCode, coll_Files(iter))
                    ' Only EFROk counts as success here. The mismatch codes EFRWrongCompanyCode,
                    ' EFRWrongSeasonCode and EFRWrongG7Version stop the run exactly as
                    ' EFRBasicError does, and whichever code came back is passed on to the caller
                    ' unchanged.
                    If lFR = EFunctionReturn.EFROk Then
                        ' Only local copies are deleted after a successful import; packages on the
                        ' removable drive stay. Errors from Kill are ignored, so a package that
                        ' cannot be deleted is imported again on the next run, where the upsert
                        ' steps overwrite matching rows instead of adding duplicates.
                        If p_transmissionMode = ETransMode.ETModeLocal Then
                            ' Error trapping is switched to resume-next for the single Kill call.
                            ' A locked or already missing file therefore neither raises an error
                            ' nor changes the function result.
                            On Error Resume Next
                            Kill(coll_Files(iter))
                            ' Switching trapping off again right after Kill means any error raised
                            ' in later iterations reaches the caller instead of being skipped
                            ' silently.
                            On Error GoTo 0
                        End If
                    Else
                        ' The first failing package stops the run. Later packages wait for the
                        ' next run, and earlier ones stay imported (and, in local mode, deleted).
                        ImportBase = lFR
                        ' ps_abortFile receives the same full path that was passed to the unzip
                        ' and update calls. Example: with three packages where the second returns
                        ' EFRWrongSeasonCode, the first is imported (and deleted in local mode),
                        ' ps_abortFile names the second, and the third is never opened.
                        ps_abortFile = coll_Files(iter)
                        Exit Function
                    End If
                Else
                    ' An unzip failure is reported as EFRBasicError, the same code a failed SQL
                    ' step inside UpdateFromGImportExport gives, so the result alone does not tell
                    ' the two apart. ps_abortFile still names the package concerned.
                    ImportBase = EFunctionReturn.EFRBasicError
                    ps_abortFile = coll_Files(iter)
                    Exit Function
                End If
            Next iter
        Else
            ' Finding no package at all is reported separately from success.
            ImportBase = EFunctionReturn.EFRNoZipFiles
            ' EFRNoZipFiles leaves ps_abortFile unchanged, because no package was processed.
            Exit Function
        End If

        ' Reached only when every listed package returned EFROk. ps_abortFile is not written on
        ' this path.
        ImportBase = EFunctionReturn.EFROk

    End Function

    ''' <summary>
    ''' Checks the unpacked package against the company, the active season and the installed
    ''' version. It then copies thirteen package tables into empty tmp_ clones of their targets and
    ''' merges each one into its target. It returns EFROk on success, EFRWrongCompanyCode,
    ''' EFRWrongSeasonCode or EFRWrongG7Version on a mismatch, and EFRBasicError for any other
    ''' failure.
    ''' </summary>
    Private Function UpdateFromGImportExport(ByRef p_companyCode As GBasic.GBString, ByRef ps_basePath As String) As EFunctionReturn


        ' l_SQL is rebuilt for every statement. Each SELECT, UPDATE and INSERT below starts with a
        ' plain assignment before the & appends, so no text from the previous statement carries
        ' over.
        Dim l_SQL As String
        ' TmpBase opens the unpacked package database. Every read of package tables goes through
        ' it, while every write goes through GI or GA.
        Dim TmpBase As New GBasic.GMDBDAO
        ' GIDsn is filled by Find from the name in GI.DSN. The driver type and the AccessDBQ or
        ' SQLDatabase values used for the connect string come from it.
        Dim GIDsn As New GBasic.GDsn
        ' GADsn plays the same part for the name in GA.DSN.
        Dim GADsn As New GBasic.GDsn
        ' bFind carries the result of the most recent step and is overwritten by each call. At
        ' rollback its current value, which is false on every route there, is what both
        ' EndTransaction calls receive.
        Dim bFind As Boolean
        ' lSrcDesc receives the package's OwnerCompany rows through the ByRef argument of
        ' TmpBase.ExecuteQueryWithResult.
        Dim lSrcDesc As DAO.Recordset = Nothing
        ' destDescSQL receives the Geski result from GA.ExecuteQueryWithResult and is closed once
        ' that query reports success.
        Dim destDescSQL As GBasic.GMDBResultSet = Nothing
        ' G7Version keeps this initial value when Geski returns no row. The version check further
        ' down then compares the trimmed package value against it.
        Dim G7Version As String = String.Empty
        ' lNbOfRecords is shared by every query that reports a row count, so each test of it
        ' refers only to the query that ran just before: first Geski, then OwnerCompany, then each
        ' package table.
        Dim lNbOfRecords As Integer
        ' bValue serves only to render the boolean False as SQL text for the BAlreadySent
        ' assignment in the Invoice UPDATE.
        Dim bValue As New GBasic.GBBoolean
        ' l_Path is a GBString so that its VBtoSQL can render the package path as SQL text for the
        ' IN clause, while its Value feeds TmpBase.Init.
        Dim l_Path As New GBasic.GBString

        ' The package data is read from this fixed file, not from ps_basePath. ImportBase unzips
        ' each package right before calling this method, one package at a time.
        l_Path.Value = GBasicGBGlobal_definst.GB.G7Path & "\Model\PartialDataTransfer\GImportExport.mdb"

        ' lDriverType is passed to each Find call and then tested to choose between the file-path
        ' form and the ODBC form of the connect string.
        Dim lDriverType As GBasic.GDeclaration.EDBDriverType
        ' If the invoicing DSN is not found, nothing is opened and the method ends at abort with
        ' EFRBasicError.
        bFind = GIDsn.Find(GInvoicingGIGlobal_definst.GI.DSN, lDriverType)
        ' A missing invoicing DSN is the only thing that stops the method at this point.
        ' Everything below, including the accounting DSN lookup, is nested under this test.
        If bFind Then
            Dim l_ConnectString As String
            ' Access databases are addressed by file path. Other drivers go through the ODBC DSN
            ' with the session user name and password.
            If lDriverType = EDBDriverType.EDBDTAccess Then
                ' For Access the string names only the database file taken from AccessDBQ. The
                ' empty connect type before the semicolon is the form DAO uses for Access
                ' databases.
                l_ConnectString = ";DATABASE=" & GIDsn.AccessDBQ
            Else
                ' The ODBC form combines the DSN name, GB.UserName, GB.Password and the SQL
                ' database name from GIDsn. For example, DSN "X" and database "Y" give
                ' "ODBC;DSN=X;UID=…;PWD=…;DATABASE=Y".
                l_ConnectString = "ODBC;DSN=" & GInvoicingGIGlobal_definst.GI.DSN & ";UID=" & GBasicGBGlobal_definst.GB.UserName & ";PWD=" & GBasicGBGlobal_definst.GB.Password & ";DATABASE=" & GIDsn.SQLDatabase
            End If
            ' The driver type is reset so the accounting lookup does not start from the invoicing
            ' driver type.
            lDriverType = 0
            ' Find is given the accounting DSN name from GA.DSN and sets lDriverType for it. The
            ' string built below uses the same two forms as the invoicing one and is stored in the
            ' same variable.
            bFind = GADsn.Find(GAccountGAGlobal_definst.GA.DSN, lDriverType)
            If lDriverType = EDBDriverType.EDBDTAccess Then
                l_ConnectString = ";DATABASE=" & GADsn.AccessDBQ
            Else
                l_ConnectString = "ODBC;DSN=" & GAccountGAGlobal_definst.GA.DSN & ";UID=" & GBasicGBGlobal_definst.GB.UserName & ";PWD=" & GBasicGBGlobal_definst.GB.Password & ";DATABASE=" & GADsn.SQLDatabase
            End If
            ' The parentheses pass an evaluated copy of l_Path.Value, so Init cannot write back
            ' into l_Path even through a ByRef parameter.
            bFind = TmpBase.Init((l_Path.Value))
            If bFind Then
                ' The installed version comes from the accounting database. Only the first row of
                ' Geski is used.
                l_SQL = "SELECT VersionNumber FROM Geski"
                ' The query runs through GA. The third argument returns the row count tested just
                ' below, apart from the Boolean result.
                bFind = GAccountGAGlobal_definst.GA.ExecuteQueryWithResult(l_SQL, destDescSQL, lNbOfRecords)
                If lNbOfRecords > 0 Then
                    destDescSQL.MoveFirst()
                    ' Trim$ removes leading and trailing spaces. The package value is trimmed as
                    ' well in the comparison, so padding on either side does not cause a version
                    ' mismatch.
                    G7Version = Trim$(destDescSQL.rdoColumns("VersionNumber").Value)
                End If
                ' Only a successful version query leads on to the package checks. A failed one
                ' sends control past all nested blocks to abort.
                If bFind Then
                    ' The result set is closed only when the query succeeded. When it failed,
                    ' control falls through to abort with EFRBasicError.
                    destDescSQL.Close()
                    ' The IN clause reads OwnerCompany directly from the package file at l_Path.
                    l_SQL = "SELECT * FROM OwnerCompany IN " & l_Path.VBtoSQL

                    ' The statement runs through TmpBase, and its IN clause names the package file
                    ' at l_Path, which is the same file TmpBase opened. The rows fill lSrcDesc and
                    ' their count fills lNbOfRecords.
                    bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lSrcDesc, lNbOfRecords)
                    ' A failed OwnerCompany query ends at abort with EFRBasicError. At that point
                    ' no check has run, no table exists and no transaction is open.
                    If Not bFind Then GoTo abort
                    ' When the package's OwnerCompany table has no row, the company, season and
                    ' version checks below are skipped and the import continues. When it has rows,
                    ' only the first row is compared.
                    If lNbOfRecords > 0 Then
                        ' MoveFirst positions the recordset on its first row, so all three checks
                        ' below read the same OwnerCompany record.
                        lSrcDesc.MoveFirst()
                        ' Only the package value is trimmed; the expected company code is compared
                        ' exactly as passed in. A mismatch returns before any table is created or
                        ' any transaction is opened, so neither database changes.
                        If Not Trim$(lSrcDesc.Fields("CompanyCode").Value) = p_companyCode.Value Then
                            ' ImportBase passes this code on unchanged, sets ps_abortFile and
                            ' stops, so the caller can tell a package meant for another company
                            ' from a technical failure. Example: the package value "  A1 " trims
                            ' to "A1" and passes only when p_companyCode.Value is exactly "A1".
                            UpdateFromGImportExport = EFunctionReturn.EFRWrongCompanyCode
                            Exit Function
                        End If
                        ' The package season must equal the active season exactly, after trimming
                        ' the package value.
                        If Not Trim$(lSrcDesc.Fields("SeasonCode").Value) = GBasicGBGlobal_definst.GB.ActiveSeasonCode Then
                            ' The season is checked only after the company matched, so a package
                            ' that fails both checks reports EFRWrongCompanyCode.
                            UpdateFromGImportExport = EFunctionReturn.EFRWrongSeasonCode
                            Exit Function
                        End If
                        ' The package G7Version must equal the VersionNumber read from the
                        ' accounting database's Geski table.
                        If Not Trim$(lSrcDesc.Fields("G7Version").Value) = G7Version Then
                            ' The version is checked last. A package whose company and season
                            ' match but whose version differs returns EFRWrongG7Version, and
                            ' nothing has been written to either database.
                            UpdateFromGImportExport = EFunctionReturn.EFRWrongG7Version
                            Exit Function
                        End If
                    End If
                    ' This is reached when all three checks pass or when OwnerCompany has no rows.
                    ' In both cases the recordset is closed before any tmp table work starts.
                    lSrcDesc.Close()

                    ' Any tmp_ table left by an earlier run that stopped before its final drop has
                    ' to go first, because SELECT ... INTO fails when the target table already
                    ' exists. Only the success path drops the tables again at the end, so this
                    ' call is also the cleanup after a run that ended at abort. DropTmpTable
                    ' ignores its results, so on a first run, with no tmp tables yet, it changes
                    ' nothing.
                    DropTmpTable()

                    ' Both modules are put in a transaction while the tmp tables are created,
                    ' accounting first.
                    bFind = GAccountGAGlobal_definst.GA.BeginTransaction
                    ' When the accounting BeginTransaction fails, every creation step is skipped.
                    ' Control falls through to abort without any EndTransaction call on either
                    ' side.
                    If bFind Then
                        ' The invoicing transaction is opened only after the accounting one has
                        ' started, so the Else branch below always has an open accounting
                        ' transaction to end.
                        bFind = GInvoicingGIGlobal_definst.GI.BeginTransaction()
                        If bFind Then
                            ' The IS NULL filter makes SELECT ... INTO build tmp_Invoice with
                            ' Invoice's exact column layout and no data. Any Invoice row whose
                            ' Code is null would be copied as well. The later "INSERT INTO Invoice
                            ' SELECT tmp_Invoice.*" depends on this identical column order, so
                            ' each tmp table must always be cloned from its own target. Every tmp
                            ' table is created on the same connection as its target (GI for the
                            ' invoicing tables, GA for the accounting tables), because the merge
                            ' joins the two in a single statement.
                            l_SQL = "SELECT Invoice.* INTO tmp_Invoice FROM Invoice WHERE Code is NULL"
                            ' SELECT … INTO runs inside the GI transaction opened above. If it
                            ' fails, the nested Ifs fall straight through to rollback, which ends
                            ' both transactions with bFind false.
                            bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                            If bFind Then
                                ' Each child table is cloned with a filter on its own reference to
                                ' the parent key, here Invoice_Code, instead of on its own key.
                                ' SalePaymentDetail, InformationDetail and InvoiceVoucher follow
                                ' the same pattern.
                                l_SQL = "SELECT InvoiceDetail.* INTO tmp_InvoiceDetail FROM InvoiceDetail WHERE Invoice_Code is NULL"
                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                If bFind Then
                                    ' tmp_SalePaymentDetail is created after tmp_InvoiceDetail in
                                    ' the same GI transaction. Failure here also reaches rollback
                                    ' with bFind false.
                                    l_SQL = "SELECT SalePaymentDetail.* INTO tmp_SalePaymentDetail FROM SalePaymentDetail WHERE Invoice_Code is NULL"
                                    bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                    If bFind Then
                                        ' tmp_InformationDetail follows the same rule. The tables
                                        ' are created one by one, and each creation depends on the
                                        ' previous one having succeeded.
                                        l_SQL = "SELECT InformationDetail.* INTO tmp_InformationDetail FROM InformationDetail WHERE Invoice_Code is NULL"
                                        bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                        If bFind Then
                                            ' tmp_InvoiceVoucher is the last invoicing clone.
                                            ' After it, all five GInvoicing_ package tables have a
                                            ' tmp table waiting for them.
                                            l_SQL = "SELECT InvoiceVoucher.* INTO tmp_InvoiceVoucher FROM InvoiceVoucher WHERE Invoice_Code is NULL"
                                            bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                            If bFind Then
                                                ' From here on the tmp tables belong to the
                                                ' accounting database, so they are created through
                                                ' GA.
                                                l_SQL = "SELECT PaymentOperation.* INTO tmp_PaymentOperation FROM PaymentOperation WHERE InternalRef is NULL"
                                                ' The accounting clones start only after all five
                                                ' invoicing clones exist. A failure here still
                                                ' reaches rollback, which ends both transactions.
                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                If bFind Then
                                                    ' The link table is filtered on
                                                    ' PaymentOperation_InternalRef, its reference to the
                                                    ' operation. This mirrors the InternalRef filter
                                                    ' used for PaymentOperation itself.
                                                    l_SQL = "SELECT PaymentOperationInvoice.* INTO tmp_PaymentOperationInvoice FROM PaymentOperationInvoice WHERE PaymentOperation_InternalRef is NULL"
                                                    bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                    If bFind Then
                                                        ' The sale chain follows: SaleOperation first, then
                                                        ' its two link tables, each filtered on its
                                                        ' reference to the sale operation.
                                                        l_SQL = "SELECT SaleOperation.* INTO tmp_SaleOperation FROM SaleOperation WHERE InternalRef is NULL"
                                                        bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                        If bFind Then
                                                            ' tmp_SaleOperationInvoice is filtered on
                                                            ' SaleOperation_InternalRef, like the discount link
                                                            ' table after it.
                                                            l_SQL = "SELECT SaleOperationInvoice.* INTO tmp_SaleOperationInvoice FROM SaleOperationInvoice WHERE SaleOperation_InternalRef is NULL"
                                                            bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                            If bFind Then
                                                                ' tmp_SaleOperationDiscountInvoice completes the
                                                                ' sale chain. Its merge later uses the same
                                                                ' three-part operation key as the plain invoice
                                                                ' link.
                                                                l_SQL = "SELECT SaleOperationDiscountInvoice.* INTO tmp_SaleOperationDiscountInvoice FROM SaleOperationDiscountInvoice WHERE SaleOperation_InternalRef is NULL"
                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                If bFind Then
                                                                    ' The order chain comes last and follows the same
                                                                    ' layout as the sale chain: the operation table
                                                                    ' first, then its two link tables.
                                                                    l_SQL = "SELECT OrderOperation.* INTO tmp_OrderOperation FROM OrderOperation WHERE InternalRef is NULL"
                                                                    bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                    If bFind Then
                                                                        ' tmp_OrderOperationInvoice is filtered on
                                                                        ' OrderOperation_InternalRef, the link's reference
                                                                        ' to the order operation.
                                                                        l_SQL = "SELECT OrderOperationInvoice.* INTO tmp_OrderOperationInvoice FROM OrderOperationInvoice WHERE OrderOperation_InternalRef is NULL"
                                                                        bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                        If bFind Then
                                                                            ' With tmp_OrderOperationDiscountInvoice, all
                                                                            ' thirteen tmp tables exist, one for each package
                                                                            ' table read further down.
                                                                            l_SQL = "SELECT OrderOperationDiscountInvoice.* INTO tmp_OrderOperationDiscountInvoice FROM OrderOperationDiscountInvoice WHERE OrderOperation_InternalRef is NULL"
                                                                            bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                            ' Reaching this If means every one of the thirteen
                                                                            ' creations succeeded. Only this branch goes on to
                                                                            ' copy package data and merge it.
                                                                            If bFind Then
                                                                                ' The empty tmp tables are committed before any data
                                                                                ' goes into them, invoicing first, then accounting.
                                                                                ' A failed commit goes to rollback. After both
                                                                                ' commits and up to the second BeginTransaction, a
                                                                                ' failure jumps straight to abort. That path ends no
                                                                                ' transaction and leaves the tmp tables in place
                                                                                ' until the next import drops them.
                                                                                bFind = GInvoicingGIGlobal_definst.GI.EndTransaction(True)
                                                                                ' When the invoicing commit fails, control goes to
                                                                                ' rollback, which calls EndTransaction with bFind
                                                                                ' false on both sides while the accounting
                                                                                ' transaction is still open.
                                                                                If Not bFind Then GoTo rollback
                                                                                ' The accounting commit runs only after the
                                                                                ' invoicing commit has succeeded. Both must succeed
                                                                                ' before any package row is read.
                                                                                bFind = GAccountGAGlobal_definst.GA.EndTransaction(True)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' One recordset variable is reused for all thirteen
                                                                                ' package tables. Each query replaces the previous
                                                                                ' recordset before its copy.
                                                                                Dim lDestDesc As DAO.Recordset = Nothing

                                                                                ' The SELECT takes every row and every column of the
                                                                                ' package table. The copy call then writes them into
                                                                                ' tmp_Invoice, which was committed empty, so
                                                                                ' afterwards tmp_Invoice holds exactly this
                                                                                ' package's invoices.
                                                                                l_SQL = "SELECT * FROM GInvoicing_Invoice"
                                                                                ' The row count returned here is not tested. An
                                                                                ' empty package table still reaches the copy call,
                                                                                ' leaves its tmp table empty, and makes the later
                                                                                ' UPDATE and INSERT for that table match nothing.
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' The package tables carry a module prefix
                                                                                ' (GInvoicing_, GAccount_), and the second argument
                                                                                ' names the same module. The target tmp table must
                                                                                ' live in that module's database, so the prefix, the
                                                                                ' module name and the tmp table have to change
                                                                                ' together.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GInvoicing", "tmp_Invoice")
                                                                                ' The copies run while no transaction opened by this
                                                                                ' method is active. When a later copy fails, rows
                                                                                ' already copied stay in the earlier tmp tables,
                                                                                ' while no target table has been changed yet.
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GInvoicing_InvoiceDetail "
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' All tmp tables are filled before any merge runs,
                                                                                ' so the order of the copies does not affect the
                                                                                ' merged data. A detail line may refer to an invoice
                                                                                ' that only arrives through tmp_Invoice.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GInvoicing", "tmp_InvoiceDetail")
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GInvoicing_SalePaymentDetail"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' Sale payment lines go into tmp_SalePaymentDetail
                                                                                ' with the module name "GInvoicing", like the other
                                                                                ' four GInvoicing_ tables.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GInvoicing", "tmp_SalePaymentDetail")
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GInvoicing_InformationDetail"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' Information lines follow the same read-then-copy
                                                                                ' pair. A failed read or a failed copy both end at
                                                                                ' abort.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GInvoicing", "tmp_InformationDetail")
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GInvoicing_InvoiceVoucher"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' tmp_InvoiceVoucher is the last invoicing tmp table
                                                                                ' to be filled. After this copy, all invoicing
                                                                                ' source data is in place.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GInvoicing", "tmp_InvoiceVoucher")
                                                                                If Not bFind Then GoTo abort

                                                                                ' From here the package tables carry the GAccount_
                                                                                ' prefix and the copy call receives "GAccount", so
                                                                                ' the rows land in the tmp tables created through
                                                                                ' GA.
                                                                                l_SQL = "SELECT * FROM GAccount_PaymentOperation"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GAccount", "tmp_PaymentOperation")
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GAccount_PaymentOperationInvoice"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' Payment links are copied right after their
                                                                                ' operations. The merge that uses them only needs
                                                                                ' both tmp tables filled before it starts.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GAccount", "tmp_PaymentOperationInvoice")
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GAccount_SaleOperation"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' Sale operations are copied next. As with every
                                                                                ' pair here, the read fills lDestDesc and the copy
                                                                                ' consumes it before the next read replaces it.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GAccount", "tmp_SaleOperation")
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GAccount_SaleOperationInvoice"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' Sale invoice links go into
                                                                                ' tmp_SaleOperationInvoice. The package table and
                                                                                ' the tmp table share the base name after the
                                                                                ' GAccount_ prefix.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GAccount", "tmp_SaleOperationInvoice")
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GAccount_SaleOperationDiscountInvoice"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' Sale discount links follow the same mapping, from
                                                                                ' GAccount_SaleOperationDiscountInvoice to
                                                                                ' tmp_SaleOperationDiscountInvoice.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GAccount", "tmp_SaleOperationDiscountInvoice")
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GAccount_OrderOperation"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' Order operations open the last group of three
                                                                                ' copies.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GAccount", "tmp_OrderOperation")
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GAccount_OrderOperationInvoice"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort
                                                                                ' Order invoice links are copied into
                                                                                ' tmp_OrderOperationInvoice.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GAccount", "tmp_OrderOperationInvoice")
                                                                                If Not bFind Then GoTo abort

                                                                                l_SQL = "SELECT * FROM GAccount_OrderOperationDiscountInvoice"
                                                                                bFind = TmpBase.ExecuteQueryWithResult(l_SQL, lDestDesc, lNbOfRecords)
                                                                                If Not bFind Then GoTo abort

                                                                                ' This last copy completes the thirteen. A failure
                                                                                ' at any copy leaves the earlier tmp tables filled
                                                                                ' while every target table is still untouched,
                                                                                ' because no merge statement has run yet.
                                                                                bFind = GGlobal.GTI.CopyDataFromPartialTrans(lDestDesc, "GAccount", "tmp_OrderOperationDiscountInvoice")
                                                                                If Not bFind Then GoTo abort
                                                                                ' A second transaction pair covers the merge itself,
                                                                                ' again opened accounting first. From the invoicing
                                                                                ' BeginTransaction on, a failure goes to rollback,
                                                                                ' which ends both transactions with bFind false.
                                                                                bFind = GAccountGAGlobal_definst.GA.BeginTransaction
                                                                                ' A failed accounting BeginTransaction goes to
                                                                                ' abort, because no transaction is open to end. The
                                                                                ' filled tmp tables stay in place.
                                                                                If Not bFind Then GoTo abort
                                                                                bFind = GInvoicingGIGlobal_definst.GI.BeginTransaction()
                                                                                ' From this point rollback is the exit for every
                                                                                ' failure, so both sides are ended with bFind false.
                                                                                If Not bFind Then GoTo rollback


                                                                                ' False is assigned before the UPDATE text is built,
                                                                                ' because VBtoSQL reads bValue.Value when the
                                                                                ' BAlreadySent clause is appended below.
                                                                                bValue.Value = False
                                                                                ' All Invoice statements run through GI. The UPDATE
                                                                                ' text is built in three parts: an optional Access
                                                                                ' join, the SET list, and an optional SQL Server
                                                                                ' FROM … WHERE.
                                                                                l_SQL = "UPDATE Invoice"
                                                                                ' Access (Jet) SQL places the join between UPDATE
                                                                                ' and SET. SQL Server instead takes FROM ... WHERE
                                                                                ' after the SET list, in the block further down.
                                                                                ' Both forms join on the same key, (CompanyCode,
                                                                                ' Code). Every UPDATE in this method follows this
                                                                                ' two-dialect pattern, chosen by the BaseType of the
                                                                                ' connection that owns the target table.
                                                                                If GInvoicingGIGlobal_definst.GI.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    ' With an Access base the full text reads "UPDATE
                                                                                    ' Invoice INNER JOIN tmp_Invoice ON (…) AND (…) SET
                                                                                    ' Invoice.IType = tmp_Invoice.IType, …". With SQL
                                                                                    ' Server it reads "UPDATE Invoice SET … FROM
                                                                                    ' tmp_Invoice WHERE (…) AND (…)".
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_Invoice"
                                                                                    l_SQL = l_SQL & " ON (Invoice.CompanyCode = tmp_Invoice.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (Invoice.Code = tmp_Invoice.Code)"
                                                                                End If
                                                                                ' Columns left out of this list keep their local
                                                                                ' values on matched rows, including the key columns
                                                                                ' and any column added to Invoice later. A new
                                                                                ' Invoice column reaches new rows automatically
                                                                                ' through tmp_Invoice.*, but is updated on existing
                                                                                ' rows only once it is added to this list.
                                                                                l_SQL = l_SQL & " SET Invoice.IType = tmp_Invoice.IType"
                                                                                ' Every item after the first begins with a comma,
                                                                                ' while the first one carries SET. A column added at
                                                                                ' the top of the list must take over SET and give
                                                                                ' the old first item a comma.
                                                                                l_SQL = l_SQL & ", Invoice.Comment = tmp_Invoice.Comment"
                                                                                l_SQL = l_SQL & ", Invoice.ExternalRef = tmp_Invoice.ExternalRef"
                                                                                l_SQL = l_SQL & ", Invoice.CreationDate = tmp_Invoice.CreationDate"
                                                                                l_SQL = l_SQL & ", Invoice.StartDate = tmp_Invoice.StartDate"
                                                                                l_SQL = l_SQL & ", Invoice.EndDate = tmp_Invoice.EndDate"
                                                                                l_SQL = l_SQL & ", Invoice.InvoiceDate = tmp_Invoice.InvoiceDate"
                                                                                l_SQL = l_SQL & ", Invoice.ValidationDate = tmp_Invoice.ValidationDate"
                                                                                l_SQL = l_SQL & ", Invoice.PaymentDate = tmp_Invoice.PaymentDate"
                                                                                l_SQL = l_SQL & ", Invoice.IrrecoverableDate = tmp_Invoice.IrrecoverableDate"
                                                                                ' Status, Edit and Irrecoverable are overwritten
                                                                                ' like any other listed column, so on every match
                                                                                ' the local values are replaced by the package's,
                                                                                ' even when the package holds null.
                                                                                l_SQL = l_SQL & ", Invoice.Status = tmp_Invoice.Status"
                                                                                l_SQL = l_SQL & ", Invoice.Edit = tmp_Invoice.Edit"
                                                                                l_SQL = l_SQL & ", Invoice.Irrecoverable = tmp_Invoice.Irrecoverable"
                                                                                l_SQL = l_SQL & ", Invoice.CurrencyCode = tmp_Invoice.CurrencyCode"
                                                                                ' The amount columns are copied as stored in the
                                                                                ' package. Nothing here recomputes totals from the
                                                                                ' detail lines, so InvoiceAmountTotal and the detail
                                                                                ' tables agree only as far as the package data does.
                                                                                l_SQL = l_SQL & ", Invoice.SaveSaleAmount = tmp_Invoice.SaveSaleAmount"
                                                                                l_SQL = l_SQL & ", Invoice.DetailAmount = tmp_Invoice.DetailAmount"
                                                                                l_SQL = l_SQL & ", Invoice.SalePayDetailAmount = tmp_Invoice.SalePayDetailAmount"
                                                                                l_SQL = l_SQL & ", Invoice.TermPayDetailAmount = tmp_Invoice.TermPayDetailAmount"
                                                                                l_SQL = l_SQL & ", Invoice.InvoiceAmount = tmp_Invoice.InvoiceAmount"
                                                                                l_SQL = l_SQL & ", Invoice.TaxAmount = tmp_Invoice.TaxAmount"
                                                                                l_SQL = l_SQL & ", Invoice.SaleAmount = tmp_Invoice.SaleAmount"
                                                                                l_SQL = l_SQL & ", Invoice.AdjustmentAmount = tmp_Invoice.AdjustmentAmount"
                                                                                l_SQL = l_SQL & ", Invoice.InvoiceAmountTotal = tmp_Invoice.InvoiceAmountTotal"
                                                                                l_SQL = l_SQL & ", Invoice.PaymentAmountTotal = tmp_Invoice.PaymentAmountTotal"
                                                                                l_SQL = l_SQL & ", Invoice.CreditAmount = tmp_Invoice.CreditAmount"
                                                                                l_SQL = l_SQL & ", Invoice.CreditAmountRest = tmp_Invoice.CreditAmountRest"
                                                                                l_SQL = l_SQL & ", Invoice.ContractDiscount = tmp_Invoice.ContractDiscount"
                                                                                l_SQL = l_SQL & ", Invoice.ExtraDiscount = tmp_Invoice.ExtraDiscount"
                                                                                l_SQL = l_SQL & ", Invoice.EDComment = tmp_Invoice.EDComment"
                                                                                l_SQL = l_SQL & ", Invoice.PartialPayment = tmp_Invoice.PartialPayment"
                                                                                l_SQL = l_SQL & ", Invoice.PPComment = tmp_Invoice.PPComment"
                                                                                l_SQL = l_SQL & ", Invoice.DetailPresentation = tmp_Invoice.DetailPresentation"
                                                                                l_SQL = l_SQL & ", Invoice.TotalsPresentation = tmp_Invoice.TotalsPresentation"
                                                                                l_SQL = l_SQL & ", Invoice.Rollup = tmp_Invoice.Rollup"
                                                                                l_SQL = l_SQL & ", Invoice.MoreInfo = tmp_Invoice.MoreInfo"
                                                                                l_SQL = l_SQL & ", Invoice.PriceGroup = tmp_Invoice.PriceGroup"
                                                                                ' The group and contract customer references are
                                                                                ' copied as plain values. No check here confirms
                                                                                ' that the referenced group or customer exists
                                                                                ' locally.
                                                                                l_SQL = l_SQL & ", Invoice.Group_CompanyCode = tmp_Invoice.Group_CompanyCode"
                                                                                l_SQL = l_SQL & ", Invoice.Group_Type = tmp_Invoice.Group_Type"
                                                                                l_SQL = l_SQL & ", Invoice.Group_Code = tmp_Invoice.Group_Code"
                                                                                l_SQL = l_SQL & ", Invoice.ContractCustomer_CompanyCode = tmp_Invoice.ContractCustomer_CompanyCode"
                                                                                l_SQL = l_SQL & ", Invoice.ContractCustomer_Code = tmp_Invoice.ContractCustomer_Code"
                                                                                l_SQL = l_SQL & ", Invoice.Report = tmp_Invoice.Report"
                                                                                l_SQL = l_SQL & ", Invoice.InformationAmount = tmp_Invoice.InformationAmount"
                                                                                l_SQL = l_SQL & ", Invoice.TaxInformationAmount = tmp_Invoice.TaxInformationAmount"
                                                                                l_SQL = l_SQL & ", Invoice.Adjustment = tmp_Invoice.Adjustment"
                                                                                l_SQL = l_SQL & ", Invoice.LimitVoucher = tmp_Invoice.LimitVoucher"
                                                                                ' IDateMode is the last column taken from
                                                                                ' tmp_Invoice. BAlreadySent, appended next, is the
                                                                                ' only item in this list that does not come from the
                                                                                ' package.
                                                                                l_SQL = l_SQL & ", Invoice.IDateMode = tmp_Invoice.IDateMode"
                                                                                ' Only invoices that already existed locally have
                                                                                ' BAlreadySent reset here; inserted invoices take
                                                                                ' the package value. The flag is written as a
                                                                                ' literal built for the invoicing base type, because
                                                                                ' Access and SQL Server spell boolean constants
                                                                                ' differently.
                                                                                l_SQL = l_SQL & ", Invoice.BAlreadySent = " & bValue.VBtoSQL(GInvoicingGIGlobal_definst.GI.BaseType)
                                                                                ' The SQL Server block is appended after the whole
                                                                                ' SET list, including BAlreadySent, so any new SET
                                                                                ' item has to be added above this If.
                                                                                If GInvoicingGIGlobal_definst.GI.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_Invoice"
                                                                                    l_SQL = l_SQL & " WHERE (Invoice.CompanyCode = tmp_Invoice.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (Invoice.Code = tmp_Invoice.Code)"
                                                                                End If
                                                                                ' The UPDATE changes only invoices whose
                                                                                ' (CompanyCode, Code) appears both locally and in
                                                                                ' tmp_Invoice. An empty tmp_Invoice makes it match
                                                                                ' nothing.
                                                                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' This runs after the UPDATE so that newly inserted
                                                                                ' invoices keep the BAlreadySent value from the
                                                                                ' package. In the other order the UPDATE would also
                                                                                ' match the rows just inserted and force their
                                                                                ' BAlreadySent to false. Together the two statements
                                                                                ' act as an upsert on (CompanyCode, Code): existing
                                                                                ' invoices are overwritten and missing ones are
                                                                                ' added, so importing the same package twice adds no
                                                                                ' duplicate invoices.
                                                                                l_SQL = "INSERT INTO Invoice SELECT tmp_Invoice.* FROM tmp_Invoice"
                                                                                ' NOT EXISTS tests the key against Invoice as it
                                                                                ' stands after the UPDATE. The UPDATE never assigns
                                                                                ' CompanyCode or Code, so the set of keys is the
                                                                                ' same before and after it.
                                                                                l_SQL = l_SQL & " WHERE NOT EXISTS"
                                                                                l_SQL = l_SQL & "(SELECT * FROM  Invoice"
                                                                                l_SQL = l_SQL & " WHERE CompanyCode = tmp_Invoice.CompanyCode"
                                                                                ' Example: tmp_Invoice holds keys (C1, 10) and (C1,
                                                                                ' 11), and Invoice already has (C1, 10). The UPDATE
                                                                                ' overwrites (C1, 10) and sets its BAlreadySent to
                                                                                ' false. This INSERT adds only (C1, 11), with the
                                                                                ' package's BAlreadySent.
                                                                                l_SQL = l_SQL & " AND Code = tmp_Invoice.Code"
                                                                                l_SQL = l_SQL & ")"
                                                                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Detail lines are keyed by (CompanyCode,
                                                                                ' Invoice_Code, Num). Nothing in this method deletes
                                                                                ' rows, so a local line whose Num is absent from the
                                                                                ' package is kept next to the imported lines.
                                                                                l_SQL = "UPDATE InvoiceDetail"
                                                                                ' The detail UPDATE joins on all three key columns.
                                                                                ' Both the Access ON clause and the SQL Server WHERE
                                                                                ' clause must name the same three columns for the
                                                                                ' two dialects to match the same rows.
                                                                                If GInvoicingGIGlobal_definst.GI.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_InvoiceDetail"
                                                                                    l_SQL = l_SQL & " ON (InvoiceDetail.CompanyCode = tmp_InvoiceDetail.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (InvoiceDetail.Invoice_Code = tmp_InvoiceDetail.Invoice_Code)"
                                                                                    l_SQL = l_SQL & " AND (InvoiceDetail.Num = tmp_InvoiceDetail.Num)"
                                                                                End If
                                                                                ' Unlike the Invoice UPDATE, no column is forced to
                                                                                ' a fixed value here. Every listed column comes from
                                                                                ' tmp_InvoiceDetail.
                                                                                l_SQL = l_SQL & " SET InvoiceDetail.IDType = tmp_InvoiceDetail.IDType"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.AccountingDate = tmp_InvoiceDetail.AccountingDate"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.OperationDate = tmp_InvoiceDetail.OperationDate"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.Reference = tmp_InvoiceDetail.Reference"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.Label = tmp_InvoiceDetail.Label"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.Quantity = tmp_InvoiceDetail.Quantity"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.UnitPrice = tmp_InvoiceDetail.UnitPrice"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.TaxRate = tmp_InvoiceDetail.TaxRate"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.Amount = tmp_InvoiceDetail.Amount"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.Voucher = tmp_InvoiceDetail.Voucher"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.PriceGroup_CompanyCode  = tmp_InvoiceDetail.PriceGroup_CompanyCode"
                                                                                l_SQL = l_SQL & ", InvoiceDetail.PriceGroup_Code  = tmp_InvoiceDetail.PriceGroup_Code"
                                                                                ' The same three-column condition as the Access join
                                                                                ' is repeated for SQL Server, after the SET list.
                                                                                If GInvoicingGIGlobal_definst.GI.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_InvoiceDetail"
                                                                                    l_SQL = l_SQL & " WHERE (InvoiceDetail.CompanyCode = tmp_InvoiceDetail.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (InvoiceDetail.Invoice_Code = tmp_InvoiceDetail.Invoice_Code)"
                                                                                    l_SQL = l_SQL & " AND (InvoiceDetail.Num = tmp_InvoiceDetail.Num)"
                                                                                End If
                                                                                ' Detail updates run after both Invoice statements,
                                                                                ' so every invoice a package line refers to has been
                                                                                ' written by then, as long as the package contains
                                                                                ' it.
                                                                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' The insert runs after the update, so lines it adds
                                                                                ' are not written twice. tmp_InvoiceDetail.* relies
                                                                                ' on the same column order as InvoiceDetail, which
                                                                                ' the clone guarantees.
                                                                                l_SQL = "INSERT INTO InvoiceDetail SELECT tmp_InvoiceDetail.* FROM tmp_InvoiceDetail"
                                                                                l_SQL = l_SQL & " WHERE NOT EXISTS"
                                                                                l_SQL = l_SQL & "(SELECT * FROM  InvoiceDetail"
                                                                                l_SQL = l_SQL & " WHERE CompanyCode = tmp_InvoiceDetail.CompanyCode"
                                                                                l_SQL = l_SQL & " AND Invoice_Code = tmp_InvoiceDetail.Invoice_Code"
                                                                                l_SQL = l_SQL & " AND Num = tmp_InvoiceDetail.Num"
                                                                                l_SQL = l_SQL & ")"
                                                                                ' A failed insert goes to rollback, which ends both
                                                                                ' transactions. The invoice and detail changes made
                                                                                ' above are passed to the same EndTransaction calls
                                                                                ' with bFind false.
                                                                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Sale payment lines use the same three-part key as
                                                                                ' invoice details. Local lines missing from the
                                                                                ' package are kept.
                                                                                l_SQL = "UPDATE SalePaymentDetail"
                                                                                If GInvoicingGIGlobal_definst.GI.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_SalePaymentDetail"
                                                                                    l_SQL = l_SQL & " ON (SalePaymentDetail.CompanyCode = tmp_SalePaymentDetail.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (SalePaymentDetail.Invoice_Code = tmp_SalePaymentDetail.Invoice_Code)"
                                                                                    l_SQL = l_SQL & " AND (SalePaymentDetail.Num = tmp_SalePaymentDetail.Num)"
                                                                                End If
                                                                                ' The key columns CompanyCode, Invoice_Code and Num
                                                                                ' are never assigned, so the UPDATE cannot move a
                                                                                ' payment line to another invoice.
                                                                                l_SQL = l_SQL & " SET SalePaymentDetail.AccountingDate = tmp_SalePaymentDetail.AccountingDate"
                                                                                l_SQL = l_SQL & ", SalePaymentDetail.OperationDate = tmp_SalePaymentDetail.OperationDate"
                                                                                l_SQL = l_SQL & ", SalePaymentDetail.PaymentTypeCode = tmp_SalePaymentDetail.PaymentTypeCode"
                                                                                l_SQL = l_SQL & ", SalePaymentDetail.Label = tmp_SalePaymentDetail.Label"
                                                                                l_SQL = l_SQL & ", SalePaymentDetail.Amount = tmp_SalePaymentDetail.Amount"
                                                                                l_SQL = l_SQL & ", SalePaymentDetail.Voucher = tmp_SalePaymentDetail.Voucher"
                                                                                If GInvoicingGIGlobal_definst.GI.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_SalePaymentDetail"
                                                                                    l_SQL = l_SQL & " WHERE (SalePaymentDetail.CompanyCode = tmp_SalePaymentDetail.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (SalePaymentDetail.Invoice_Code = tmp_SalePaymentDetail.Invoice_Code)"
                                                                                    l_SQL = l_SQL & " AND (SalePaymentDetail.Num = tmp_SalePaymentDetail.Num)"
                                                                                End If
                                                                                ' The UPDATE runs through GI, like every statement
                                                                                ' on the five invoicing tables.
                                                                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' The insert runs after its UPDATE, as everywhere in
                                                                                ' this method, so the lines it adds are not
                                                                                ' rewritten in the same pass.
                                                                                l_SQL = "INSERT INTO SalePaymentDetail SELECT tmp_SalePaymentDetail.* FROM tmp_SalePaymentDetail"
                                                                                l_SQL = l_SQL & " WHERE NOT EXISTS"
                                                                                l_SQL = l_SQL & "(SELECT * FROM  SalePaymentDetail"
                                                                                l_SQL = l_SQL & " WHERE CompanyCode = tmp_SalePaymentDetail.CompanyCode"
                                                                                l_SQL = l_SQL & " AND Invoice_Code = tmp_SalePaymentDetail.Invoice_Code"
                                                                                l_SQL = l_SQL & " AND Num = tmp_SalePaymentDetail.Num"
                                                                                l_SQL = l_SQL & ")"
                                                                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Information lines use the same three-part key,
                                                                                ' (CompanyCode, Invoice_Code, Num).
                                                                                l_SQL = "UPDATE InformationDetail"
                                                                                ' InformationDetail repeats the detail pattern: a
                                                                                ' three-column join for Access, or a FROM … WHERE
                                                                                ' for SQL Server.
                                                                                If GInvoicingGIGlobal_definst.GI.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_InformationDetail"
                                                                                    l_SQL = l_SQL & " ON (InformationDetail.CompanyCode = tmp_InformationDetail.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (InformationDetail.Invoice_Code = tmp_InformationDetail.Invoice_Code)"
                                                                                    l_SQL = l_SQL & " AND (InformationDetail.Num = tmp_InformationDetail.Num)"
                                                                                End If
                                                                                ' IDType, Reference, Label, Quantity, UnitPrice,
                                                                                ' TaxRate, Amount, Voucher and Adjustment are
                                                                                ' refreshed together with InformationDate. Columns
                                                                                ' left out keep their local values.
                                                                                l_SQL = l_SQL & " SET InformationDetail.IDType = tmp_InformationDetail.IDType"
                                                                                l_SQL = l_SQL & ", InformationDetail.InformationDate = tmp_InformationDetail.InformationDate"
                                                                                l_SQL = l_SQL & ", InformationDetail.Reference = tmp_InformationDetail.Reference"
                                                                                l_SQL = l_SQL & ", InformationDetail.Label = tmp_InformationDetail.Label"
                                                                                l_SQL = l_SQL & ", InformationDetail.Quantity = tmp_InformationDetail.Quantity"
                                                                                l_SQL = l_SQL & ", InformationDetail.UnitPrice = tmp_InformationDetail.UnitPrice"
                                                                                l_SQL = l_SQL & ", InformationDetail.TaxRate = tmp_InformationDetail.TaxRate"
                                                                                l_SQL = l_SQL & ", InformationDetail.Amount = tmp_InformationDetail.Amount"
                                                                                l_SQL = l_SQL & ", InformationDetail.Voucher = tmp_InformationDetail.Voucher"
                                                                                l_SQL = l_SQL & ", InformationDetail.Adjustment = tmp_InformationDetail.Adjustment"
                                                                                If GInvoicingGIGlobal_definst.GI.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_InformationDetail"
                                                                                    l_SQL = l_SQL & " WHERE (InformationDetail.CompanyCode = tmp_InformationDetail.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (InformationDetail.Invoice_Code = tmp_InformationDetail.Invoice_Code)"
                                                                                    l_SQL = l_SQL & " AND (InformationDetail.Num = tmp_InformationDetail.Num)"
                                                                                End If
                                                                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' New information lines are inserted whole through
                                                                                ' tmp_InformationDetail.*, so they take every
                                                                                ' package column, including any not named in the SET
                                                                                ' list above.
                                                                                l_SQL = "INSERT INTO InformationDetail SELECT tmp_InformationDetail.* FROM tmp_InformationDetail"
                                                                                l_SQL = l_SQL & " WHERE NOT EXISTS"
                                                                                l_SQL = l_SQL & "(SELECT * FROM  InformationDetail"
                                                                                l_SQL = l_SQL & " WHERE CompanyCode = tmp_InformationDetail.CompanyCode"
                                                                                l_SQL = l_SQL & " AND Invoice_Code = tmp_InformationDetail.Invoice_Code"
                                                                                l_SQL = l_SQL & " AND Num = tmp_InformationDetail.Num"
                                                                                l_SQL = l_SQL & ")"
                                                                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Vouchers are keyed by invoice and voucher number.
                                                                                ' Only the customer and group references are
                                                                                ' refreshed on existing rows.
                                                                                l_SQL = "UPDATE InvoiceVoucher"
                                                                                ' Vouchers join on (CompanyCode, Invoice_Code,
                                                                                ' Voucher). The voucher number plays the part Num
                                                                                ' plays in the detail tables.
                                                                                If GInvoicingGIGlobal_definst.GI.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_InvoiceVoucher"
                                                                                    l_SQL = l_SQL & " ON (InvoiceVoucher.CompanyCode = tmp_InvoiceVoucher.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (InvoiceVoucher.Invoice_Code = tmp_InvoiceVoucher.Invoice_Code)"
                                                                                    l_SQL = l_SQL & " AND (InvoiceVoucher.Voucher = tmp_InvoiceVoucher.Voucher)"
                                                                                End If
                                                                                ' Existing vouchers change only in these four
                                                                                ' reference columns. New vouchers get every column
                                                                                ' through the INSERT that follows.
                                                                                l_SQL = l_SQL & " SET InvoiceVoucher.ContractCustomer_CompanyCode = tmp_InvoiceVoucher.ContractCustomer_CompanyCode"
                                                                                l_SQL = l_SQL & ", InvoiceVoucher.ContractCustomer_Code = tmp_InvoiceVoucher.ContractCustomer_Code"
                                                                                l_SQL = l_SQL & ", InvoiceVoucher.Group_CompanyCode = tmp_InvoiceVoucher.Group_CompanyCode"
                                                                                l_SQL = l_SQL & ", InvoiceVoucher.Group_Code = tmp_InvoiceVoucher.Group_Code"
                                                                                If GInvoicingGIGlobal_definst.GI.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_InvoiceVoucher"
                                                                                    l_SQL = l_SQL & " WHERE (InvoiceVoucher.CompanyCode = tmp_InvoiceVoucher.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (InvoiceVoucher.Invoice_Code = tmp_InvoiceVoucher.Invoice_Code)"
                                                                                    l_SQL = l_SQL & " AND (InvoiceVoucher.Voucher = tmp_InvoiceVoucher.Voucher)"
                                                                                End If
                                                                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' A voucher already present locally is not inserted
                                                                                ' again, so its columns outside the four above keep
                                                                                ' their local values.
                                                                                l_SQL = "INSERT INTO InvoiceVoucher SELECT tmp_InvoiceVoucher.* FROM tmp_InvoiceVoucher"
                                                                                l_SQL = l_SQL & " WHERE NOT EXISTS"
                                                                                l_SQL = l_SQL & "(SELECT * FROM  InvoiceVoucher"
                                                                                l_SQL = l_SQL & " WHERE CompanyCode = tmp_InvoiceVoucher.CompanyCode"
                                                                                l_SQL = l_SQL & " AND Invoice_Code = tmp_InvoiceVoucher.Invoice_Code"
                                                                                l_SQL = l_SQL & " AND Voucher = tmp_InvoiceVoucher.Voucher"
                                                                                l_SQL = l_SQL & ")"
                                                                                bFind = GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Payment operations are matched on company, cash
                                                                                ' state and internal reference. In the link tables
                                                                                ' the cash state column is named CashStateRef
                                                                                ' instead.
                                                                                l_SQL = "UPDATE PaymentOperation"
                                                                                ' PaymentOperation and the operation tables after it
                                                                                ' are merged through GA, and each UPDATE picks its
                                                                                ' dialect from GA.BaseType instead of GI.BaseType.
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_PaymentOperation"
                                                                                    l_SQL = l_SQL & " ON (PaymentOperation.CompanyCode = tmp_PaymentOperation.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (PaymentOperation.CashState_InternalRef = tmp_PaymentOperation.CashState_InternalRef)"
                                                                                    l_SQL = l_SQL & " AND (PaymentOperation.InternalRef = tmp_PaymentOperation.InternalRef)"
                                                                                End If
                                                                                ' TransactionCode and OperationType are overwritten
                                                                                ' on a match. The three key columns are not in the
                                                                                ' list, so a matched operation keeps its identity.
                                                                                l_SQL = l_SQL & " SET PaymentOperation.TransactionCode = tmp_PaymentOperation.TransactionCode"
                                                                                l_SQL = l_SQL & ", PaymentOperation.OperationType = tmp_PaymentOperation.OperationType"
                                                                                l_SQL = l_SQL & ", PaymentOperation.OperationDate = tmp_PaymentOperation.OperationDate"
                                                                                l_SQL = l_SQL & ", PaymentOperation.PaymentTypeCode = tmp_PaymentOperation.PaymentTypeCode"
                                                                                l_SQL = l_SQL & ", PaymentOperation.MainCurrencyCode = tmp_PaymentOperation.MainCurrencyCode"
                                                                                l_SQL = l_SQL & ", PaymentOperation.Amount = tmp_PaymentOperation.Amount"
                                                                                l_SQL = l_SQL & ", PaymentOperation.Difference = tmp_PaymentOperation.Difference"
                                                                                l_SQL = l_SQL & ", PaymentOperation.CurrencyCode = tmp_PaymentOperation.CurrencyCode"
                                                                                l_SQL = l_SQL & ", PaymentOperation.CurrencyAmount = tmp_PaymentOperation.CurrencyAmount"
                                                                                l_SQL = l_SQL & ", PaymentOperation.ContractCustomerCompanyCode = tmp_PaymentOperation.ContractCustomerCompanyCode"
                                                                                l_SQL = l_SQL & ", PaymentOperation.ContractCustomerCode = tmp_PaymentOperation.ContractCustomerCode"
                                                                                l_SQL = l_SQL & ", PaymentOperation.Voucher = tmp_PaymentOperation.Voucher"
                                                                                ' Client references are copied in pairs, company
                                                                                ' code and code, the same way as the contract
                                                                                ' customer pair above.
                                                                                l_SQL = l_SQL & ", PaymentOperation.ClientCompanyCode = tmp_PaymentOperation.ClientCompanyCode"
                                                                                l_SQL = l_SQL & ", PaymentOperation.ClientCode = tmp_PaymentOperation.ClientCode"
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_PaymentOperation"
                                                                                    l_SQL = l_SQL & " WHERE (PaymentOperation.CompanyCode = tmp_PaymentOperation.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (PaymentOperation.CashState_InternalRef = tmp_PaymentOperation.CashState_InternalRef)"
                                                                                    l_SQL = l_SQL & " AND (PaymentOperation.InternalRef = tmp_PaymentOperation.InternalRef)"
                                                                                End If
                                                                                ' Accounting statements run inside the GA
                                                                                ' transaction opened before the merge. A failure
                                                                                ' here still ends both transactions through
                                                                                ' rollback.
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Links are matched on the payment operation's key
                                                                                ' alone, not on the invoice, so each operation is
                                                                                ' expected to carry at most one invoice link. The
                                                                                ' UPDATE re-points an existing link to the package's
                                                                                ' invoice rather than adding a second link.
                                                                                l_SQL = "UPDATE PaymentOperationInvoice"
                                                                                ' The link columns PaymentOperation_CompanyCode,
                                                                                ' PaymentOperation_CashStateRef and
                                                                                ' PaymentOperation_InternalRef pair with the
                                                                                ' operation's CompanyCode, CashState_InternalRef and
                                                                                ' InternalRef.
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_PaymentOperationInvoice"
                                                                                    l_SQL = l_SQL & " ON (PaymentOperationInvoice.PaymentOperation_CompanyCode = tmp_PaymentOperationInvoice.PaymentOperation_CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (PaymentOperationInvoice.PaymentOperation_CashStateRef = tmp_PaymentOperationInvoice.PaymentOperation_CashStateRef)"
                                                                                    l_SQL = l_SQL & " AND (PaymentOperationInvoice.PaymentOperation_InternalRef = tmp_PaymentOperationInvoice.PaymentOperation_InternalRef)"
                                                                                End If
                                                                                ' Only the two invoice reference columns are
                                                                                ' updated, so a link row's other columns keep their
                                                                                ' local values.
                                                                                l_SQL = l_SQL & " SET PaymentOperationInvoice.Invoice_CompanyCode = tmp_PaymentOperationInvoice.Invoice_CompanyCode"
                                                                                l_SQL = l_SQL & ", PaymentOperationInvoice.Invoice_Code = tmp_PaymentOperationInvoice.Invoice_Code"
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_PaymentOperationInvoice"
                                                                                    l_SQL = l_SQL & " WHERE (PaymentOperationInvoice.PaymentOperation_CompanyCode = tmp_PaymentOperationInvoice.PaymentOperation_CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (PaymentOperationInvoice.PaymentOperation_CashStateRef = tmp_PaymentOperationInvoice.PaymentOperation_CashStateRef)"
                                                                                    l_SQL = l_SQL & " AND (PaymentOperationInvoice.PaymentOperation_InternalRef = tmp_PaymentOperationInvoice.PaymentOperation_InternalRef)"
                                                                                End If
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' This inserts only links whose operation has no
                                                                                ' link locally. With the UPDATE above, every
                                                                                ' operation in the package ends up linked to the
                                                                                ' package's invoice, whether or not it had a link
                                                                                ' before.
                                                                                l_SQL = "INSERT INTO PaymentOperationInvoice SELECT tmp_PaymentOperationInvoice.* FROM tmp_PaymentOperationInvoice"
                                                                                ' Example: the package links operation (C1, S1, 5)
                                                                                ' to invoice 10 and operation (C1, S1, 6) to invoice
                                                                                ' 11, while operation 5 is linked to invoice 9
                                                                                ' locally. The UPDATE changes operation 5's link to
                                                                                ' invoice 10, and this INSERT adds operation 6's
                                                                                ' link.
                                                                                l_SQL = l_SQL & " WHERE NOT EXISTS"
                                                                                l_SQL = l_SQL & "(SELECT * FROM  PaymentOperationInvoice"
                                                                                l_SQL = l_SQL & " WHERE PaymentOperationInvoice.PaymentOperation_CompanyCode = tmp_PaymentOperationInvoice.PaymentOperation_CompanyCode"
                                                                                l_SQL = l_SQL & " AND PaymentOperationInvoice.PaymentOperation_CashStateRef = tmp_PaymentOperationInvoice.PaymentOperation_CashStateRef"
                                                                                l_SQL = l_SQL & " AND PaymentOperationInvoice.PaymentOperation_InternalRef = tmp_PaymentOperationInvoice.PaymentOperation_InternalRef"
                                                                                l_SQL = l_SQL & ")"
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                ' After this check the payment operations and their
                                                                                ' links are fully merged. The sale chain that
                                                                                ' follows uses the same order: operation UPDATE,
                                                                                ' link UPDATE, link INSERT.
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Sale operations use the same three-part key as
                                                                                ' payment operations. Columns left out of the SET
                                                                                ' list keep their local values.
                                                                                l_SQL = "UPDATE SaleOperation"
                                                                                ' SaleOperation joins on the same three columns as
                                                                                ' PaymentOperation: CompanyCode,
                                                                                ' CashState_InternalRef and InternalRef.
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_SaleOperation"
                                                                                    l_SQL = l_SQL & " ON (SaleOperation.CompanyCode = tmp_SaleOperation.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperation.CashState_InternalRef = tmp_SaleOperation.CashState_InternalRef)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperation.InternalRef = tmp_SaleOperation.InternalRef)"
                                                                                End If
                                                                                ' The SET list begins with the cash desk, user and
                                                                                ' transaction fields and runs to TaxAmount. Every
                                                                                ' item copies the same-named column from
                                                                                ' tmp_SaleOperation.
                                                                                l_SQL = l_SQL & " SET SaleOperation.CashDeskCode = tmp_SaleOperation.CashDeskCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.CashDeskModelCode = tmp_SaleOperation.CashDeskModelCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.UserCode = tmp_SaleOperation.UserCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.TransactionCode = tmp_SaleOperation.TransactionCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.OperationType = tmp_SaleOperation.OperationType"
                                                                                l_SQL = l_SQL & ", SaleOperation.TicketCompanyCode = tmp_SaleOperation.TicketCompanyCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.TicketCode = tmp_SaleOperation.TicketCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.TicketMinUnit = tmp_SaleOperation.TicketMinUnit"
                                                                                l_SQL = l_SQL & ", SaleOperation.TicketUsage = tmp_SaleOperation.TicketUsage"
                                                                                l_SQL = l_SQL & ", SaleOperation.TicketQuantity = tmp_SaleOperation.TicketQuantity"
                                                                                l_SQL = l_SQL & ", SaleOperation.MainCurrencyCode = tmp_SaleOperation.MainCurrencyCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.TicketPrice = tmp_SaleOperation.TicketPrice"
                                                                                l_SQL = l_SQL & ", SaleOperation.Amount = tmp_SaleOperation.Amount"
                                                                                l_SQL = l_SQL & ", SaleOperation.Difference = tmp_SaleOperation.Difference"
                                                                                l_SQL = l_SQL & ", SaleOperation.CurrencyCode = tmp_SaleOperation.CurrencyCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.CurrencyTicketPrice = tmp_SaleOperation.CurrencyTicketPrice"
                                                                                l_SQL = l_SQL & ", SaleOperation.CurrencyAmount = tmp_SaleOperation.CurrencyAmount"
                                                                                ' RateTax and DiscountRate are copied from the
                                                                                ' package, not recomputed from the price group
                                                                                ' written just after them.
                                                                                l_SQL = l_SQL & ", SaleOperation.RateTax = tmp_SaleOperation.RateTax"
                                                                                l_SQL = l_SQL & ", SaleOperation.DiscountRate = tmp_SaleOperation.DiscountRate"
                                                                                l_SQL = l_SQL & ", SaleOperation.PriceGroupCompanyCode = tmp_SaleOperation.PriceGroupCompanyCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.PriceGroupCode = tmp_SaleOperation.PriceGroupCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.ContractCustomerCompanyCode = tmp_SaleOperation.ContractCustomerCompanyCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.ContractCustomerCode = tmp_SaleOperation.ContractCustomerCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.Voucher = tmp_SaleOperation.Voucher"
                                                                                l_SQL = l_SQL & ", SaleOperation.ClientCompanyCode = tmp_SaleOperation.ClientCompanyCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.ClientCode = tmp_SaleOperation.ClientCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.OrderCompanyCode = tmp_SaleOperation.OrderCompanyCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.OrderCode = tmp_SaleOperation.OrderCode"
                                                                                l_SQL = l_SQL & ", SaleOperation.StartValidityDate = tmp_SaleOperation.StartValidityDate"
                                                                                l_SQL = l_SQL & ", SaleOperation.EndValidityDate = tmp_SaleOperation.EndValidityDate"
                                                                                ' The printed and duplicate counters and the first
                                                                                ' and control ticket numbers are replaced by the
                                                                                ' package values on every match.
                                                                                l_SQL = l_SQL & ", SaleOperation.RealNumberOfPrinted = tmp_SaleOperation.RealNumberOfPrinted"
                                                                                l_SQL = l_SQL & ", SaleOperation.RealNumberOfDuplicate = tmp_SaleOperation.RealNumberOfDuplicate"
                                                                                l_SQL = l_SQL & ", SaleOperation.NumFirstTicket = tmp_SaleOperation.NumFirstTicket"
                                                                                l_SQL = l_SQL & ", SaleOperation.NumControlTicket = tmp_SaleOperation.NumControlTicket"
                                                                                ' The flags BMoreInfo, BInvoice and BDiscount are
                                                                                ' copied as they are. No rule here derives them from
                                                                                ' the link tables merged next.
                                                                                l_SQL = l_SQL & ", SaleOperation.BMoreInfo = tmp_SaleOperation.BMoreInfo"
                                                                                l_SQL = l_SQL & ", SaleOperation.BInvoice = tmp_SaleOperation.BInvoice"
                                                                                l_SQL = l_SQL & ", SaleOperation.BDiscount = tmp_SaleOperation.BDiscount"
                                                                                l_SQL = l_SQL & ", SaleOperation.TaxAmount = tmp_SaleOperation.TaxAmount"
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_SaleOperation"
                                                                                    l_SQL = l_SQL & " WHERE (SaleOperation.CompanyCode = tmp_SaleOperation.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperation.CashState_InternalRef = tmp_SaleOperation.CashState_InternalRef)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperation.InternalRef = tmp_SaleOperation.InternalRef)"
                                                                                End If
                                                                                ' Sale operations are written before their links, so
                                                                                ' each link the INSERT below adds refers to an
                                                                                ' operation present in SaleOperation, as long as the
                                                                                ' package contains that operation.
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' As with payment links, the match is on the sale
                                                                                ' operation's key only, so an existing link is
                                                                                ' re-pointed to the package's invoice.
                                                                                l_SQL = "UPDATE SaleOperationInvoice"
                                                                                ' Sale invoice links use SaleOperation_CompanyCode,
                                                                                ' SaleOperation_CashStateRef and
                                                                                ' SaleOperation_InternalRef as their key.
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_SaleOperationInvoice"
                                                                                    l_SQL = l_SQL & " ON (SaleOperationInvoice.SaleOperation_CompanyCode = tmp_SaleOperationInvoice.SaleOperation_CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperationInvoice.SaleOperation_CashStateRef = tmp_SaleOperationInvoice.SaleOperation_CashStateRef)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperationInvoice.SaleOperation_InternalRef = tmp_SaleOperationInvoice.SaleOperation_InternalRef)"
                                                                                End If
                                                                                l_SQL = l_SQL & " SET SaleOperationInvoice.Invoice_CompanyCode = tmp_SaleOperationInvoice.Invoice_CompanyCode"
                                                                                l_SQL = l_SQL & ", SaleOperationInvoice.Invoice_Code = tmp_SaleOperationInvoice.Invoice_Code"
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_SaleOperationInvoice"
                                                                                    l_SQL = l_SQL & " WHERE (SaleOperationInvoice.SaleOperation_CompanyCode = tmp_SaleOperationInvoice.SaleOperation_CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperationInvoice.SaleOperation_CashStateRef = tmp_SaleOperationInvoice.SaleOperation_CashStateRef)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperationInvoice.SaleOperation_InternalRef = tmp_SaleOperationInvoice.SaleOperation_InternalRef)"
                                                                                End If
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Only links whose sale operation key is absent
                                                                                ' locally are inserted. Links that matched were
                                                                                ' already re-pointed by the UPDATE above.
                                                                                l_SQL = "INSERT INTO SaleOperationInvoice SELECT tmp_SaleOperationInvoice.* FROM tmp_SaleOperationInvoice"
                                                                                l_SQL = l_SQL & " WHERE NOT EXISTS"
                                                                                l_SQL = l_SQL & "(SELECT * FROM  SaleOperationInvoice"
                                                                                l_SQL = l_SQL & " WHERE SaleOperationInvoice.SaleOperation_CompanyCode = tmp_SaleOperationInvoice.SaleOperation_CompanyCode"
                                                                                l_SQL = l_SQL & " AND SaleOperationInvoice.SaleOperation_CashStateRef = tmp_SaleOperationInvoice.SaleOperation_CashStateRef"
                                                                                l_SQL = l_SQL & " AND SaleOperationInvoice.SaleOperation_InternalRef = tmp_SaleOperationInvoice.SaleOperation_InternalRef"
                                                                                l_SQL = l_SQL & ")"
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Discount links follow the same rule: one link per
                                                                                ' sale operation key, re-pointed by the UPDATE and
                                                                                ' added by the INSERT when missing.
                                                                                l_SQL = "UPDATE SaleOperationDiscountInvoice"
                                                                                ' Discount links join on the same three sale
                                                                                ' operation columns as plain sale invoice links.
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_SaleOperationDiscountInvoice"
                                                                                    l_SQL = l_SQL & " ON (SaleOperationDiscountInvoice.SaleOperation_CompanyCode = tmp_SaleOperationDiscountInvoice.SaleOperation_CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperationDiscountInvoice.SaleOperation_CashStateRef = tmp_SaleOperationDiscountInvoice.SaleOperation_CashStateRef)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperationDiscountInvoice.SaleOperation_InternalRef = tmp_SaleOperationDiscountInvoice.SaleOperation_InternalRef)"
                                                                                End If
                                                                                ' As in the other link tables, only
                                                                                ' Invoice_CompanyCode and Invoice_Code are updated.
                                                                                l_SQL = l_SQL & " SET SaleOperationDiscountInvoice.Invoice_CompanyCode = tmp_SaleOperationDiscountInvoice.Invoice_CompanyCode"
                                                                                l_SQL = l_SQL & ",SaleOperationDiscountInvoice.Invoice_Code = tmp_SaleOperationDiscountInvoice.Invoice_Code"
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_SaleOperationDiscountInvoice"
                                                                                    l_SQL = l_SQL & " WHERE (SaleOperationDiscountInvoice.SaleOperation_CompanyCode = tmp_SaleOperationDiscountInvoice.SaleOperation_CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperationDiscountInvoice.SaleOperation_CashStateRef = tmp_SaleOperationDiscountInvoice.SaleOperation_CashStateRef)"
                                                                                    l_SQL = l_SQL & " AND (SaleOperationDiscountInvoice.SaleOperation_InternalRef = tmp_SaleOperationDiscountInvoice.SaleOperation_InternalRef)"
                                                                                End If
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' The NOT EXISTS test uses the full table name on
                                                                                ' both sides of each comparison, like the other link
                                                                                ' inserts in the accounting part.
                                                                                l_SQL = "INSERT INTO SaleOperationDiscountInvoice SELECT tmp_SaleOperationDiscountInvoice.* FROM tmp_SaleOperationDiscountInvoice"
                                                                                l_SQL = l_SQL & " WHERE NOT EXISTS"
                                                                                l_SQL = l_SQL & "(SELECT * FROM SaleOperationDiscountInvoice"
                                                                                l_SQL = l_SQL & " WHERE SaleOperationDiscountInvoice.SaleOperation_CompanyCode = tmp_SaleOperationDiscountInvoice.SaleOperation_CompanyCode"
                                                                                l_SQL = l_SQL & " AND SaleOperationDiscountInvoice.SaleOperation_CashStateRef = tmp_SaleOperationDiscountInvoice.SaleOperation_CashStateRef"
                                                                                l_SQL = l_SQL & " AND SaleOperationDiscountInvoice.SaleOperation_InternalRef = tmp_SaleOperationDiscountInvoice.SaleOperation_InternalRef"
                                                                                l_SQL = l_SQL & ")"
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Order operations use the same three-part key. The
                                                                                ' master order and payment operation references are
                                                                                ' copied from the package exactly as they are.
                                                                                l_SQL = "UPDATE OrderOperation"
                                                                                ' OrderOperation joins on CompanyCode,
                                                                                ' CashState_InternalRef and InternalRef, the same
                                                                                ' key as the other operation tables.
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_OrderOperation"
                                                                                    l_SQL = l_SQL & " ON (OrderOperation.CompanyCode = tmp_OrderOperation.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperation.CashState_InternalRef = tmp_OrderOperation.CashState_InternalRef)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperation.InternalRef = tmp_OrderOperation.InternalRef)"
                                                                                End If
                                                                                l_SQL = l_SQL & " SET OrderOperation.CashDeskCode = tmp_OrderOperation.CashDeskCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.CashDeskModelCode = tmp_OrderOperation.CashDeskModelCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.UserCode = tmp_OrderOperation.UserCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.TransactionCode = tmp_OrderOperation.TransactionCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.OperationType = tmp_OrderOperation.OperationType"
                                                                                ' The master order reference is made of three
                                                                                ' columns, MOrderOperation_CompanyCode,
                                                                                ' MOrderOperation_CashStateRef and
                                                                                ' MOrderOperation_InternalRef. All three are
                                                                                ' overwritten together, so a matched order keeps no
                                                                                ' part of its old master reference.
                                                                                l_SQL = l_SQL & ", OrderOperation.MOrderOperation_CompanyCode = tmp_OrderOperation.MOrderOperation_CompanyCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.MOrderOperation_CashStateRef = tmp_OrderOperation.MOrderOperation_CashStateRef"
                                                                                l_SQL = l_SQL & ", OrderOperation.MOrderOperation_InternalRef = tmp_OrderOperation.MOrderOperation_InternalRef"
                                                                                ' The payment operation reference uses the same
                                                                                ' three-part pattern as the master order reference
                                                                                ' just above.
                                                                                l_SQL = l_SQL & ", OrderOperation.PaymentOperation_CompanyCode = tmp_OrderOperation.PaymentOperation_CompanyCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.PaymentOperation_CashStateRef = tmp_OrderOperation.PaymentOperation_CashStateRef"
                                                                                l_SQL = l_SQL & ", OrderOperation.PaymentOperation_InternalRef = tmp_OrderOperation.PaymentOperation_InternalRef"
                                                                                l_SQL = l_SQL & ", OrderOperation.OperationDate = tmp_OrderOperation.OperationDate"
                                                                                l_SQL = l_SQL & ", OrderOperation.TicketCompanyCode = tmp_OrderOperation.TicketCompanyCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.TicketCode = tmp_OrderOperation.TicketCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.TicketMinUnit = tmp_OrderOperation.TicketMinUnit"
                                                                                l_SQL = l_SQL & ", OrderOperation.TicketUsage = tmp_OrderOperation.TicketUsage"
                                                                                l_SQL = l_SQL & ", OrderOperation.TicketQuantity = tmp_OrderOperation.TicketQuantity"
                                                                                l_SQL = l_SQL & ", OrderOperation.MainCurrencyCode = tmp_OrderOperation.MainCurrencyCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.TicketPrice = tmp_OrderOperation.TicketPrice"
                                                                                l_SQL = l_SQL & ", OrderOperation.Amount = tmp_OrderOperation.Amount"
                                                                                l_SQL = l_SQL & ", OrderOperation.Difference = tmp_OrderOperation.Difference"
                                                                                l_SQL = l_SQL & ", OrderOperation.CurrencyCode = tmp_OrderOperation.CurrencyCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.CurrencyTicketPrice = tmp_OrderOperation.CurrencyTicketPrice"
                                                                                l_SQL = l_SQL & ", OrderOperation.CurrencyAmount = tmp_OrderOperation.CurrencyAmount"
                                                                                l_SQL = l_SQL & ", OrderOperation.RateTax = tmp_OrderOperation.RateTax"
                                                                                l_SQL = l_SQL & ", OrderOperation.DiscountRate = tmp_OrderOperation.DiscountRate"
                                                                                l_SQL = l_SQL & ", OrderOperation.PriceGroupCompanyCode = tmp_OrderOperation.PriceGroupCompanyCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.PriceGroupCode = tmp_OrderOperation.PriceGroupCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.ContractCustomerCompanyCode = tmp_OrderOperation.ContractCustomerCompanyCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.ContractCustomerCode = tmp_OrderOperation.ContractCustomerCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.Voucher = tmp_OrderOperation.Voucher"
                                                                                l_SQL = l_SQL & ", OrderOperation.ClientCompanyCode = tmp_OrderOperation.ClientCompanyCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.ClientCode = tmp_OrderOperation.ClientCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.OrderCompanyCode = tmp_OrderOperation.OrderCompanyCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.OrderCode = tmp_OrderOperation.OrderCode"
                                                                                l_SQL = l_SQL & ", OrderOperation.StartValidityDate = tmp_OrderOperation.StartValidityDate"
                                                                                l_SQL = l_SQL & ", OrderOperation.EndValidityDate = tmp_OrderOperation.EndValidityDate"
                                                                                ' The OrderOperation SET list includes
                                                                                ' NumControlTicket but none of the printed,
                                                                                ' duplicate or first-ticket columns set for
                                                                                ' SaleOperation.
                                                                                l_SQL = l_SQL & ", OrderOperation.NumControlTicket = tmp_OrderOperation.NumControlTicket"
                                                                                l_SQL = l_SQL & ", OrderOperation.BMoreInfo = tmp_OrderOperation.BMoreInfo"
                                                                                l_SQL = l_SQL & ", OrderOperation.BInvoice = tmp_OrderOperation.BInvoice"
                                                                                l_SQL = l_SQL & ", OrderOperation.BDiscount = tmp_OrderOperation.BDiscount"
                                                                                l_SQL = l_SQL & ", OrderOperation.TaxAmount = tmp_OrderOperation.TaxAmount"
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_OrderOperation"
                                                                                    l_SQL = l_SQL & " WHERE (OrderOperation.CompanyCode = tmp_OrderOperation.CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperation.CashState_InternalRef = tmp_OrderOperation.CashState_InternalRef)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperation.InternalRef = tmp_OrderOperation.InternalRef)"
                                                                                End If
                                                                                ' The order links are merged after the order
                                                                                ' operations, the same order the sale chain used.
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Order links are matched on the order operation's
                                                                                ' key only, so an existing link is re-pointed to the
                                                                                ' package's invoice.
                                                                                l_SQL = "UPDATE OrderOperationInvoice"
                                                                                ' Order invoice links use
                                                                                ' OrderOperation_CompanyCode,
                                                                                ' OrderOperation_CashStateRef and
                                                                                ' OrderOperation_InternalRef as their key.
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_OrderOperationInvoice"
                                                                                    l_SQL = l_SQL & " ON (OrderOperationInvoice.OrderOperation_CompanyCode = tmp_OrderOperationInvoice.OrderOperation_CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperationInvoice.OrderOperation_CashStateRef = tmp_OrderOperationInvoice.OrderOperation_CashStateRef)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperationInvoice.OrderOperation_InternalRef = tmp_OrderOperationInvoice.OrderOperation_InternalRef)"
                                                                                End If
                                                                                l_SQL = l_SQL & " SET OrderOperationInvoice.Invoice_CompanyCode = tmp_OrderOperationInvoice.Invoice_CompanyCode"
                                                                                l_SQL = l_SQL & ", OrderOperationInvoice.Invoice_Code = tmp_OrderOperationInvoice.Invoice_Code"
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_OrderOperationInvoice"
                                                                                    l_SQL = l_SQL & " WHERE (OrderOperationInvoice.OrderOperation_CompanyCode = tmp_OrderOperationInvoice.OrderOperation_CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperationInvoice.OrderOperation_CashStateRef = tmp_OrderOperationInvoice.OrderOperation_CashStateRef)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperationInvoice.OrderOperation_InternalRef = tmp_OrderOperationInvoice.OrderOperation_InternalRef)"
                                                                                End If
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' A link is inserted only when no link for the same
                                                                                ' order operation key exists, so each order
                                                                                ' operation ends with at most the one link coming
                                                                                ' from this package.
                                                                                l_SQL = "INSERT INTO OrderOperationInvoice SELECT tmp_OrderOperationInvoice.* FROM tmp_OrderOperationInvoice"
                                                                                l_SQL = l_SQL & " WHERE NOT EXISTS"
                                                                                l_SQL = l_SQL & "(SELECT * FROM  OrderOperationInvoice"
                                                                                l_SQL = l_SQL & " WHERE OrderOperationInvoice.OrderOperation_CompanyCode = tmp_OrderOperationInvoice.OrderOperation_CompanyCode"
                                                                                l_SQL = l_SQL & " AND OrderOperationInvoice.OrderOperation_CashStateRef = tmp_OrderOperationInvoice.OrderOperation_CashStateRef"
                                                                                l_SQL = l_SQL & " AND OrderOperationInvoice.OrderOperation_InternalRef = tmp_OrderOperationInvoice.OrderOperation_InternalRef"
                                                                                l_SQL = l_SQL & ")"
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Discount links of order operations follow the same
                                                                                ' one-link-per-operation rule.
                                                                                l_SQL = "UPDATE OrderOperationDiscountInvoice"
                                                                                ' Order discount links use the same three order
                                                                                ' operation columns for both the Access join and the
                                                                                ' SQL Server WHERE.
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTAccess Then
                                                                                    l_SQL = l_SQL & " INNER JOIN tmp_OrderOperationDiscountInvoice"
                                                                                    l_SQL = l_SQL & " ON (OrderOperationDiscountInvoice.OrderOperation_CompanyCode = tmp_OrderOperationDiscountInvoice.OrderOperation_CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperationDiscountInvoice.OrderOperation_CashStateRef = tmp_OrderOperationDiscountInvoice.OrderOperation_CashStateRef)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperationDiscountInvoice.OrderOperation_InternalRef = tmp_OrderOperationDiscountInvoice.OrderOperation_InternalRef)"
                                                                                End If
                                                                                l_SQL = l_SQL & " SET OrderOperationDiscountInvoice.Invoice_CompanyCode = tmp_OrderOperationDiscountInvoice.Invoice_CompanyCode"
                                                                                l_SQL = l_SQL & ", OrderOperationDiscountInvoice.Invoice_Code = tmp_OrderOperationDiscountInvoice.Invoice_Code"
                                                                                If GAccountGAGlobal_definst.GA.BaseType = EDBDriverType.EDBDTSQLServer Then
                                                                                    l_SQL = l_SQL & " FROM tmp_OrderOperationDiscountInvoice"
                                                                                    l_SQL = l_SQL & " WHERE (OrderOperationDiscountInvoice.OrderOperation_CompanyCode = tmp_OrderOperationDiscountInvoice.OrderOperation_CompanyCode)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperationDiscountInvoice.OrderOperation_CashStateRef = tmp_OrderOperationDiscountInvoice.OrderOperation_CashStateRef)"
                                                                                    l_SQL = l_SQL & " AND (OrderOperationDiscountInvoice.OrderOperation_InternalRef = tmp_OrderOperationDiscountInvoice.OrderOperation_InternalRef)"
                                                                                End If
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' This is the last merge statement. When it
                                                                                ' succeeds, all thirteen target tables have received
                                                                                ' the package data inside the open transactions.
                                                                                l_SQL = "INSERT INTO OrderOperationDiscountInvoice SELECT tmp_OrderOperationDiscountInvoice.* FROM tmp_OrderOperationDiscountInvoice"
                                                                                l_SQL = l_SQL & " WHERE NOT EXISTS"
                                                                                l_SQL = l_SQL & "(SELECT * FROM  OrderOperationDiscountInvoice"
                                                                                l_SQL = l_SQL & " WHERE OrderOperationDiscountInvoice.OrderOperation_CompanyCode = tmp_OrderOperationDiscountInvoice.OrderOperation_CompanyCode"
                                                                                l_SQL = l_SQL & " AND OrderOperationDiscountInvoice.OrderOperation_CashStateRef = tmp_OrderOperationDiscountInvoice.OrderOperation_CashStateRef"
                                                                                l_SQL = l_SQL & " AND OrderOperationDiscountInvoice.OrderOperation_InternalRef = tmp_OrderOperationDiscountInvoice.OrderOperation_InternalRef"
                                                                                l_SQL = l_SQL & ")"
                                                                                bFind = GAccountGAGlobal_definst.GA.ExecuteQuery(l_SQL)
                                                                                If Not bFind Then GoTo rollback

                                                                                ' Accounting is ended first, then invoicing. bFind
                                                                                ' is true at this point on every path that reaches
                                                                                ' it. A failed accounting commit goes to rollback.
                                                                                bFind = GAccountGAGlobal_definst.GA.EndTransaction(bFind)
                                                                                ' If the accounting EndTransaction fails, rollback
                                                                                ' ends both sides with bFind false while the
                                                                                ' invoicing transaction is still open.
                                                                                If Not bFind Then GoTo rollback
                                                                                ' The invoicing EndTransaction is called only after
                                                                                ' the accounting one has succeeded.
                                                                                bFind = GInvoicingGIGlobal_definst.GI.EndTransaction(bFind)
                                                                                ' A failure of this last EndTransaction goes to
                                                                                ' abort rather than rollback. By then the accounting
                                                                                ' EndTransaction has already run with True, and
                                                                                ' EFRBasicError is returned.
                                                                                If Not bFind Then GoTo abort

                                                                                ' The tmp tables are dropped only after both
                                                                                ' commits. On every failure path they remain until
                                                                                ' the next import starts.
                                                                                Call DropTmpTable()

                                                                                ' DropTmpTable ignores its results, so a drop that
                                                                                ' fails does not change the EFROk result set here.
                                                                                UpdateFromGImportExport = EFunctionReturn.EFROk
                                                                                ' Exit Function keeps success from falling into
                                                                                ' rollback and abort, which sit directly below the
                                                                                ' nested Ifs.
                                                                                Exit Function
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
' This is reached in two ways: by GoTo from a failed commit, the failed second invoicing
' BeginTransaction or any merge statement that fails, or by falling out of the nested Ifs when
' creating a tmp table fails. On both routes bFind is false when it is passed to EndTransaction.
' Execution then continues into abort.
rollback:
                            ' bFind is false here, so accounting is ended first with False, then
                            ' invoicing, the same order in which the transactions were opened.
                            GAccountGAGlobal_definst.GA.EndTransaction(bFind)
                            ' After both calls, control falls through the closing End Ifs into
                            ' abort, so every path through rollback returns EFRBasicError.
                            GInvoicingGIGlobal_definst.GI.EndTransaction(bFind)
                        Else
                            ' The invoicing transaction did not start; the accounting one is ended.
                            GAccountGAGlobal_definst.GA.EndTransaction(False)
                        End If
                    End If
                End If
            End If
        End If
' Every outcome other than success and the three package mismatches ends here with EFRBasicError.
' That covers a missing invoicing DSN, a package database that does not open, a failed version
' query, a failed tmp table creation or copy, and a failed merge statement.
abort:
        ' abort is also reached by simply falling through when any of the guarding Ifs at the top
        ' is false. The three mismatch exits and the success exit leave earlier with Exit Function
        ' and never get here.
        UpdateFromGImportExport = EFunctionReturn.EFRBasicError

    End Function

    ''' <summary>
    ''' Drops all thirteen tmp tables, each on the connection that created it. Results are ignored,
    ''' so a table that does not exist does not stop the rest. It is called before the tmp tables
    ''' are created and again after a successful merge.
    ''' </summary>
    Private Sub DropTmpTable()

        ' l_Sql is reused for each of the thirteen statements, and each DROP is sent right after
        ' it is assigned.
        Dim l_Sql As String

        l_Sql = "DROP TABLE tmp_Invoice"
        ' The Boolean from ExecuteQuery is discarded, so a failed drop, for example of a table
        ' that was never created, goes unnoticed by the caller.
        GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_InvoiceDetail"
        GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_SalePaymentDetail"
        GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_InformationDetail"
        GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_InvoiceVoucher"
        GInvoicingGIGlobal_definst.GI.ExecuteQuery(l_Sql)
        ' From here the eight accounting tmp tables are dropped through GA, the same one that
        ' created them.
        l_Sql = "DROP TABLE tmp_PaymentOperation"
        GAccountGAGlobal_definst.GA.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_PaymentOperationInvoice"
        GAccountGAGlobal_definst.GA.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_SaleOperation"
        GAccountGAGlobal_definst.GA.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_SaleOperationInvoice"
        GAccountGAGlobal_definst.GA.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_SaleOperationDiscountInvoice"
        GAccountGAGlobal_definst.GA.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_OrderOperation"
        GAccountGAGlobal_definst.GA.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_OrderOperationInvoice"
        GAccountGAGlobal_definst.GA.ExecuteQuery(l_Sql)
        l_Sql = "DROP TABLE tmp_OrderOperationDiscountInvoice"
        ' This list must stay in step with the thirteen SELECT … INTO statements in
        ' UpdateFromGImportExport. A tmp table added there but not here would survive a successful
        ' run and make its SELECT … INTO fail on the next import.
        GAccountGAGlobal_definst.GA.ExecuteQuery(l_Sql)

    End Sub

    ''' <summary>
    ''' Polls every 500 ms until LinkedTable, counted through the invoicing connection, holds as
    ''' many rows as RootTable in the package database.
    ''' </summary>
    Private Sub WaitUntilLinkOK(ByRef l_TmpBase As GBasic.GMDBDAO, ByRef RootTable As String, ByRef LinkedTable As String)

        ' l_NbOfRecords is the target count, taken once from the RecordCount of the package
        ' table's TableDef.
        Dim l_NbOfRecords As Integer
        ' l_Nbr holds the latest count read from LinkedTable. The loop test compares it with
        ' l_NbOfRecords after each sleep.
        Dim l_Nbr As Integer
        Dim l_SQl As String
        ' l_ResultSet is refilled through the ByRef argument on every pass, so each read of Nbr
        ' sees the newest count.
        Dim l_ResultSet As GBasic.GMDBResultSet = Nothing

        ' The package table's row count is read once; only the linked count is re-read on each
        ' pass. DAO reports -1 as the TableDef RecordCount of an attached table, which skips the
        ' wait.
        l_NbOfRecords = l_TmpBase.Base.TableDefs(RootTable).RecordCount
        ' A count of zero or below skips the loop, so a root table whose count is not positive
        ' returns at once.
        If l_NbOfRecords > 0 Then
            ' The test sits at the bottom, so the body runs at least once. Example: a root count
            ' of 200 and linked counts of 150 then 200 give two passes and about one second of
            ' sleep.
            Do
                ' LinkedTable is concatenated into the SQL as given, so it must be a table name
                ' that GI can query directly.
                l_SQl = "SELECT count(*) as Nbr FROM " & LinkedTable
                ' A failed count query ends the wait without any signal to the caller.
                If Not GInvoicingGIGlobal_definst.GI.ExecuteQueryWithResultNoNbr(l_SQl, l_ResultSet) Then Exit Sub
                ' CInt turns the Nbr column into an Integer for the comparison with the TableDef
                ' count.
                l_Nbr = CInt(l_ResultSet.rdoColumns("Nbr").Value)
                ' There is no time limit, so the loop ends only when the counts match or a count
                ' query fails. DoEvents keeps the window processing messages during the wait,
                ' which also lets other UI events run in the meantime.
                GBasicGBGlobal_definst.GB.FSystem.Sleep(500)
                System.Windows.Forms.Application.DoEvents()
            Loop Until l_Nbr = l_NbOfRecords

        End If

    End Sub

End Class
