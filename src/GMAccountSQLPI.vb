' Imports partial-transfer zip files into the database reached through GA. ImportBase gathers
' every GAExp*.zip from a drive folder or the local WorkTrans folder, unzips each through MCopyGD
' and merges it with UpdateFromGImportExport, stopping at the first failure.
' UpdateFromGImportExport checks the OwnerCompany row of the fixed GImportExport.mdb against the
' caller's company, the active season and the Geski version. It then builds eighteen tmp_ tables
' shaped like the live ones, fills them from the export's GAccount_ tables, and in one transaction
' updates matching live rows and inserts missing ones. DropTmpTable clears the tmp_ tables before
' each build and after a commit, and WaitUntilLinkOK polls until two row counts match.
Option Strict Off
Option Explicit On

Imports GBasic
Imports GBasicCS
Imports GData
Imports GDeclaration
Imports GBasic.GDeclaration
Imports GAccount

''' <summary>
''' The class declares no fields, so nothing carries over from one call to the next. All of its work
''' goes through the shared objects GB, GA, GTI and MCopyGD. It never opens or selects the GA
''' connection, so GA must already point at the target database before ImportBase is called. Every
''' query, both transactions and every DROP TABLE in this class run on that one connection.
''' </summary>
Public Class GMAccountSQLPI
  ''' <summary>
  ''' Returns EFROk only when every zip found is unzipped and merged. It returns EFRUserCancel when
  ''' the disk drive cannot be reached, EFRBasicError when the folder is not accessible or an unzip
  ''' fails, EFRNoZipFiles when no file matches, and otherwise the failing code from
  ''' UpdateFromGImportExport. ps_abortFile is written only on the two per-file failure paths and
  ''' keeps the caller's value on every other return. Example: with files A, B and C where B fails,
  ''' A is already committed (and deleted in local mode), the result is B's code, ps_abortFile holds
  ''' B's full path, and C is never opened.
  ''' </summary>
  Function ImportBase(ByRef p_transmissionMode As ETransMode, ByRef p_companyCode As GBString, ByRef ps_abortFile As String) As EFunctionReturn
    ' Starts empty so that a transmission mode not listed in the Select leaves no path to search.
    Dim MyPath As String = String.Empty
    Dim TheFile As String
    ' Used as a 1-based index into cFiles, which the loop below reads from 1 to Count.
    Dim TheFileNumber As Short
    ' Created only in the disk branch, and only when GB.Drive fails the first accessibility test.
    Dim MyDrive As GDrive
    'Operational Request #463
    Dim cFiles As New GCollectionString
    ' Receives the merge result of the current file. Only a value other than EFROk is passed back
    ' to the caller.
    Dim returnValue As EFunctionReturn
    ' Overwritten by each unzip, so its starting True value never decides anything by itself.
    Dim bGood As Boolean = True
    Select Case p_transmissionMode
      Case ETransMode.ETModeDisk
        ' In disk mode the folder is GB.Drive exactly as stored. Dir results are appended to it
        ' directly below, so this value has to end with a path separator for the joined paths to
        ' be valid.
        MyPath = GB.Drive
        ' A first test of the drive folder. When it fails, GDrive gets a second chance before the
        ' import gives up.
        If GB.DirIsAccessible(MyPath, False) = False Then
          MyDrive = New GDrive
          MyDrive.Value = GB.Drive
          ' Only a False result from GDrive.IsAccessible ends the import here, and it is reported
          ' as EFRUserCancel rather than as an error. When it returns True, MyPath stays GB.Drive
          ' and the general accessibility test below runs on it again.
          If MyDrive.IsAccessible(False, True, False) = False Then
            ' ps_abortFile is not touched on this path, because no file has been looked at yet.
            ImportBase = EFunctionReturn.EFRUserCancel
            Exit Function
          End If
        End If
      ' For any mode other than these two, MyPath stays empty and the accessibility check below
      ' decides the result.
      Case ETransMode.ETModeLocal
        ' The trailing backslash matters because the file pattern and each Dir result are appended
        ' with no separator. For example, with GB.GPath equal to P, the search pattern becomes
        ' P\WorkTrans\GAExp*.zip and a found file becomes P\WorkTrans\ plus its name.
        MyPath = GB.GPath & "\WorkTrans\"
    End Select
    ' Runs for every mode, which makes it the single gate before any file is touched. An empty
    ' MyPath from an unlisted mode reaches this test as well.
    If GB.DirIsAccessible(MyPath, False) = True Then
      ' Only names that start with GAExp and end in .zip are picked up. Any other file in the
      ' folder is ignored.
      TheFile = MyPath & "GAExp*.zip"
      ' Dir with a pattern returns the first matching bare file name, without its folder, or ""
      ' when nothing matches. Calling Dir() with no argument then continues that same search.
      TheFile = Dir(TheFile)
      ' The whole file list is collected before any unzip or delete, so the Kill below never runs
      ' while the Dir() enumeration is still open. Files are handled in the order Dir returns
      ' them, and nothing here sorts that list.
      Do While TheFile <> ""
        ' The folder is prefixed here because Dir returned only the file name. The three Nothing
        ' arguments leave the collection's optional key and position parameters unset, so each
        ' entry is appended at the end.
        cFiles.Add(MyPath & TheFile, Nothing, Nothing, Nothing)
        TheFile = Dir()
      Loop
    Else
      ' An inaccessible folder ends the import before any file is read. ps_abortFile is not set on
      ' this path.
      ImportBase = EFunctionReturn.EFRBasicError
      Exit Function
    End If
    'Operational Request #463
    If cFiles.Count > 0 Then
      For TheFileNumber = 1 To cFiles.Count
        ' Unzips the current file through MCopyGD. A False result stops the whole run before this
        ' file reaches the database, and it also stops every file after it.
        bGood = MCopyGD.BasicUnZipImportExport(cFiles(TheFileNumber))
        If bGood Then
          ' Merges the unzipped data. The company code is passed on so the export's owner row can
          ' be compared against it before anything is written.
          returnValue = UpdateFromGImportExport(p_companyCode, cFiles(TheFileNumber))
          If returnValue = EFunctionReturn.EFROk Then
            ' Only local mode removes a zip after its successful merge. In disk mode the files
            ' stay in the folder, so a later disk import of the same folder finds them again and
            ' merges them a second time.
            If p_transmissionMode = ETransMode.ETModeLocal Then
              ' Errors from Kill are suppressed, so a file that is locked or already gone does not
              ' turn a committed merge into a failure. On Error GoTo 0 then restores normal error
              ' raising for the rest of the loop.
              On Error Resume Next
              Kill(cFiles(TheFileNumber))
              On Error GoTo 0
            End If
          Else
            ' Files earlier in the list have already been committed by their own merges, so
            ' returning here does not undo them. The caller gets both the failure code and the
            ' path of the file that caused it.
            ImportBase = returnValue
            ps_abortFile = cFiles(TheFileNumber)
            Exit Function
          End If
        Else
          ' An unzip failure is always reported as EFRBasicError together with the path of the
          ' file that failed.
          ImportBase = EFunctionReturn.EFRBasicError
          ps_abortFile = cFiles(TheFileNumber)
          Exit Function
        End If
      Next
    Else
      ImportBase = EFunctionReturn.EFRNoZipFiles
      Exit Function
    End If
    ' Reached only after every collected file has unzipped and merged with EFROk.
    ImportBase = EFunctionReturn.EFROk
  End Function

  ''' <summary>
  ''' Returns EFRWrongCompanyCode, EFRWrongSeasonCode or EFRWrongG7Version before any table is
  ''' created. It returns EFROk only after the merge transaction commits and the tmp_ tables are
  ''' dropped, and EFRBasicError on every other path. Reads come from the export database through
  ''' TmpCFG and from Geski through GA. All writes go through GA. The export database is always
  ''' opened from the fixed path built below, whatever file path is passed in.
  ''' </summary>
  Private Function UpdateFromGImportExport(ByRef p_companyCode As GBString, ByRef ps_basePath As String) As EFunctionReturn
    ' A DAO connection to the export database. It is released before each return.
    Dim TmpCFG As New GMDBDAO
    Dim GIETmpPath As New GBasic.GBString
    Dim bGood As Boolean
    ' Receives the OwnerCompany rows. Only its first row is compared below.
    Dim CurrentTransSet As DAO.Recordset = Nothing
    Dim VersionSet As GMDBResultSet = Nothing
    ' Stays String.Empty when Geski returns no row. In that case an export whose trimmed G7Version
    ' is also empty passes the version test.
    Dim CurrentVersion As String = String.Empty
    ' Held as a GBBoolean so that VBtoSQL can render it as a literal in the syntax of the
    ' connected database type.
    Dim CashStateCanBeTransmitted As New GBBoolean
    Dim querystring As String
    ' Receives each query's row count. It decides whether the version and owner rows are read, but
    ' it is not checked after the eighteen export reads.
    Dim nbr As Integer
    ' One recordset variable is reused for all eighteen export reads. Each ExecuteQueryWithResult
    ' call reassigns it before the copy that follows.
    Dim RS As DAO.Recordset

    'Open GImportExport Database
    GIETmpPath.Value = GB.G7Path & "\Model\PartialDataTransfer\GImportExport.mdb"
    ' Everything else in the function depends on this Init. When it fails, the code falls through
    ' to the end, where TmpCFG is disposed and EFRBasicError is returned.
    bGood = TmpCFG.Init(GIETmpPath.Value)

    If bGood = True Then
      ' Geski is read through GA, not TmpCFG. The version compared below therefore comes from
      ' that connection, not from GImportExport.mdb. If the query returns no row, CurrentVersion
      ' keeps its initial String.Empty and the check below still runs.
      querystring = "SELECT VersionNumber FROM Geski"
      ' The row count is tested before the query result. So when the query succeeds with no rows,
      ' the code still goes on to the owner checks with an empty version.
      bGood = GA.ExecuteQueryWithResult(querystring, VersionSet, nbr)
      If nbr > 0 Then
        VersionSet.MoveFirst()
        ' Only the first Geski row is used, and it is trimmed. For example, a stored value of " 7
        ' " compares as "7".
        CurrentVersion = Trim(VersionSet.rdoColumns("VersionNumber").Value)
      End If
      If bGood = True Then
        ' VersionSet is closed only on this successful path. A failed version query drops to the
        ' final EFRBasicError.
        Call VersionSet.Close()
        'Verify OwnerInfo
        querystring = "SELECT * FROM OwnerCompany"
        ' The owner row comes from the export, not from the live database, so these checks say who
        ' produced the file.
        bGood = TmpCFG.ExecuteQueryWithResult(querystring, CurrentTransSet, nbr)
        If bGood = True Then
          ' When OwnerCompany is empty, all three checks are skipped and the import goes on
          ' unchecked.
          If nbr > 0 Then
            CurrentTransSet.MoveFirst()
            ' Only the export's value is trimmed. An export code "ABC " therefore matches a caller
            ' code "ABC", but a caller code "ABC " never matches. Each mismatch closes the
            ' recordset and disposes TmpCFG before returning, so nothing in the live database has
            ' changed yet.
            If Trim(CurrentTransSet.Fields("CompanyCode").Value) <> p_companyCode.Value Then
              UpdateFromGImportExport = EFunctionReturn.EFRWrongCompanyCode
              Call CurrentTransSet.Close()
              TmpCFG.Dispose()
              Exit Function
            End If
            ' The export must belong to the season now active in GB. Otherwise the file is refused
            ' with its own return code.
            If Trim(CurrentTransSet.Fields("SeasonCode").Value) <> GB.ActiveSeasonCode Then
              UpdateFromGImportExport = EFunctionReturn.EFRWrongSeasonCode
              Call CurrentTransSet.Close()
              TmpCFG.Dispose()
              Exit Function
            End If
            ' Compares the export's G7Version with the version read from Geski above. A file
            ' produced under a different version is refused before any tmp table is built.
            If Trim(CurrentTransSet.Fields("G7Version").Value) <> CurrentVersion Then
              UpdateFromGImportExport = EFunctionReturn.EFRWrongG7Version
              Call CurrentTransSet.Close()
              TmpCFG.Dispose()
              Exit Function
            End If
          End If
          ' Closed on every path that reaches table creation, whether or not the owner row
          ' existed.
          Call CurrentTransSet.Close()
          ' SELECT INTO cannot create a table that already exists. Any run that stopped before the
          ' drop after the merge leaves these tables behind, so they are cleared here first. DropTmpTable
          ' ignores each result, so tables that are already absent do not stop the import.
          Call DropTmpTable()
          'Code directly from GCashState.TransferToOtherBase
          'Create tempory tables
          bGood = GA.BeginTransaction
          ' A first transaction that cannot start ends the import before any tmp_ table exists.
          ' The tables were just dropped, so none are left over from this call.
          If bGood = False Then
            UpdateFromGImportExport = EFunctionReturn.EFRBasicError
            TmpCFG.Dispose()
            Exit Function
          End If
          If bGood = True Then
            ' SELECT INTO gives each tmp_ table the columns of its live table, in the same order.
            ' The filter on a key column being NULL keeps rows out wherever that column is always
            ' filled. The INSERT ... SELECT tmp_X.* statements later depend on this matching
            ' column order. Each of the eighteen statements runs only if all earlier ones
            ' succeeded, so the first failure skips the rest.
            querystring = "SELECT CashState.* INTO tmp_CashState FROM CashState WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT PaymentOperation.* INTO tmp_PaymentOperation FROM PaymentOperation WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT SaleOperation.* INTO tmp_SaleOperation FROM SaleOperation WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT OrderOperation.* INTO tmp_OrderOperation FROM OrderOperation WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT SaleMoreInfo.* INTO tmp_SaleMoreInfo FROM SaleMoreInfo WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT Stock.* INTO tmp_Stock FROM Stock WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT PaperManagement.* INTO tmp_PaperManagement FROM PaperManagement WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT PaymentMoreInfo.* INTO tmp_PaymentMoreInfo FROM PaymentMoreInfo WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            ' From here on, several tables are filtered on a different column
            ' (OrderOperation_InternalRef, SaleOperation_InternalRef, CancelInternalRef and so
            ' on). In each case the column is one that the later join for that table matches on.
            querystring = "SELECT OrderMoreInfo.* INTO tmp_OrderMoreInfo FROM OrderMoreInfo WHERE OrderOperation_InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT SaleOperationInvoice.* INTO tmp_SaleOperationInvoice FROM SaleOperationInvoice WHERE SaleOperation_InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT OrderOperationInvoice.* INTO tmp_OrderOperationInvoice FROM OrderOperationInvoice WHERE OrderOperation_InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT PaymentOperationInvoice.* INTO tmp_PaymentOperationInvoice FROM PaymentOperationInvoice WHERE PaymentOperation_InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT SaleOperationDiscountInvoice.* INTO tmp_SaleOperationDiscountInvoice FROM SaleOperationDiscountInvoice WHERE SaleOperation_InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT OrderOperationDiscountInvoice.* INTO tmp_OrderOperationDiscountInvoice FROM OrderOperationDiscountInvoice WHERE OrderOperation_InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT CreditTemposki.* INTO tmp_CreditTemposki FROM CreditTemposki WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT SaleCancel.* INTO tmp_SaleCancel FROM SaleCancel WHERE CancelInternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT SErrors.* INTO tmp_SErrors FROM SErrors WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            querystring = "SELECT RecycledKeycard.* INTO tmp_RecycledKeycard FROM RecycledKeycard WHERE InternalRef is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          If bGood = True Then
            ' On success, the commit result replaces bGood, so a failed commit still blocks the
            ' copy steps and leads to EFRBasicError.
            bGood = GA.EndTransaction(True)
          Else
            ' EndTransaction gets the False flag, and bGood stays False. Every copy step is then
            ' skipped, and the failure branch after the second BeginTransaction returns
            ' EFRBasicError.
            Call GA.EndTransaction(bGood)
          End If

          ' Copy table GAccount_CashState to tmp_CashState 
          If bGood = True Then
            ' Cleared before the first read. After that, each read simply reassigns RS.
            RS = Nothing
            ' Only this export read is ordered, by CompanyCode and InternalRef. The other
            ' seventeen are read in whatever order the export database returns them.
            querystring = "SELECT * FROM GAccount_CashState ORDER BY CompanyCode, InternalRef"
            ' The row count is not checked, so an empty GAccount_ table is not a failure and is
            ' handed to the copy like any other.
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            ' Copies the export rows into the tmp_ table on the GA side. Every later read and copy
            ' is guarded by bGood, so the first False here skips everything up to the failure
            ' return.
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_CashState")
          End If
          ' Copy table GAccount_PaymentOperation to tmp_PaymentOperation 
          If bGood = True Then
            ' The same read-then-copy pair repeats for each of the remaining seventeen tables,
            ' each GAccount_X going into tmp_X. A table added to the creation list above needs a
            ' matching pair here and a matching merge below.
            querystring = "SELECT * FROM GAccount_PaymentOperation"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_PaymentOperation")
          End If
          ' Copy table GAccount_SaleOperation to tmp_SaleOperation 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_SaleOperation"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_SaleOperation")
          End If
          ' Copy table GAccount_OrderOperation to tmp_OrderOperation 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_OrderOperation"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_OrderOperation")
          End If
          ' Copy table GAccount_SaleMoreInfo to tmp_SaleMoreInfo 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_SaleMoreInfo"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_SaleMoreInfo")
          End If
          ' Copy table GAccount_Stock to tmp_Stock 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_Stock"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_Stock")
          End If
          ' Copy table GAccount_PaperManagement to tmp_PaperManagement 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_PaperManagement"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_PaperManagement")
          End If
          ' Copy table GAccount_PaymentMoreInfo to tmp_PaymentMoreInfo 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_PaymentMoreInfo"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_PaymentMoreInfo")
          End If
          ' Copy table GAccount_OrderMoreInfo to tmp_OrderMoreInfo 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_OrderMoreInfo"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_OrderMoreInfo")
          End If
          ' Copy table GAccount_SaleOperationInvoice to tmp_SaleOperationInvoice 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_SaleOperationInvoice"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_SaleOperationInvoice")
          End If
          ' Copy table GAccount_OrderOperationInvoice to tmp_OrderOperationInvoice 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_OrderOperationInvoice"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_OrderOperationInvoice")
          End If
          ' Copy table GAccount_PaymentOperationInvoice to tmp_PaymentOperationInvoice 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_PaymentOperationInvoice"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_PaymentOperationInvoice")
          End If
          ' Copy table GAccount_SaleOperationDiscountInvoice to tmp_SaleOperationDiscountInvoice 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_SaleOperationDiscountInvoice"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_SaleOperationDiscountInvoice")
          End If
          ' Copy table GAccount_OrderOperationDiscountInvoice to tmp_OrderOperationDiscountInvoice 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_OrderOperationDiscountInvoice"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_OrderOperationDiscountInvoice")
          End If
          ' Copy table GAccount_CreditTemposki to tmp_CreditTemposki 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_CreditTemposki"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_CreditTemposki")
          End If
          ' Copy table GAccount_SaleCancel to tmp_SaleCancel 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_SaleCancel"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_SaleCancel")
          End If
          ' Copy table GAccount_SErrors to tmp_SErrors 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_SErrors"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_SErrors")
          End If
          ' Copy table GAccount_RecycledKeycard to tmp_RecycledKeycard 
          If bGood = True Then
            querystring = "SELECT * FROM GAccount_RecycledKeycard"
            bGood = TmpCFG.ExecuteQueryWithResult(querystring, RS, nbr)
          End If
          If bGood = True Then
            bGood = GTI.CopyDataFromPartialTrans(RS, "GAccount", "tmp_RecycledKeycard")
          End If
          If bGood = True Then
            ' The export database is no longer needed once every tmp_ table is filled, so it is
            ' released before the merge starts.
            TmpCFG.Dispose()
          End If
          'Begin transaction to merge the temporary tables
          If bGood = True Then
            ' This second transaction holds every UPDATE and INSERT for all eighteen tables, so a
            ' failure part-way leaves the live tables as they were before this file. The copy from
            ' the export into the tmp tables, above, runs between the two transactions and is
            ' covered by neither.
            bGood = GA.BeginTransaction
          End If
          ' The function returns EFRBasicError here if the merge transaction cannot start or if
          ' any copy failed. The tmp tables are not dropped on this path; the DropTmpTable call
          ' before the tables are created removes them on the next import. TmpCFG is disposed here as well.
          If bGood = False Then
            UpdateFromGImportExport = EFunctionReturn.EFRBasicError
            TmpCFG.Dispose()
            Exit Function
          End If
          If bGood = True Then
            ' Reset on each call before it is rendered into the UPDATE below.
            CashStateCanBeTransmitted.Value = False
            ' Each table's UPDATE is built in one of two dialects. Access puts the join between
            ' UPDATE and SET. SQL Server uses SET followed by FROM and WHERE. For a BaseType that
            ' is neither, no join clause is added.
            querystring = "UPDATE CashState"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_CashState"
              querystring = querystring & " ON (CashState.CompanyCode = tmp_CashState.CompanyCode)"
              querystring = querystring & " AND (CashState.InternalRef = tmp_CashState.InternalRef)"
            End If
            ' The SET list changes only non-key columns. The key columns are the ones the join
            ' matches on, so they stay the same in the live row.
            querystring = querystring & " SET CashState.UserCode = tmp_CashState.UserCode"
            querystring = querystring & ", CashState.CashDeskCode = tmp_CashState.CashDeskCode"
            querystring = querystring & ", CashState.CashDeskModelCode = tmp_CashState.CashDeskModelCode"
            querystring = querystring & ", CashState.CreationDate = tmp_CashState.CreationDate"
            querystring = querystring & ", CashState.PositionNumber = tmp_CashState.PositionNumber"
            querystring = querystring & ", CashState.AccountingDate = tmp_CashState.AccountingDate"
            querystring = querystring & ", CashState.NumFirstTicket = tmp_CashState.NumFirstTicket"
            querystring = querystring & ", CashState.NumLastTicket = tmp_CashState.NumLastTicket"
            querystring = querystring & ", CashState.StartCash = tmp_CashState.StartCash"
            querystring = querystring & ", CashState.StartCashCurrency = tmp_CashState.StartCashCurrency"
            querystring = querystring & ", CashState.StartCashRemark = tmp_CashState.StartCashRemark"
            querystring = querystring & ", CashState.Status = tmp_CashState.Status"
            querystring = querystring & ", CashState.FirstAdjustTransaction = tmp_CashState.FirstAdjustTransaction"
            ' Updated CashState rows get BAlreadySent set to the False literal, whatever the
            ' export says. Rows added by the INSERT below keep the BAlreadySent value that came in
            ' the export.
            querystring = querystring & ", CashState.BAlreadySent = " & CashStateCanBeTransmitted.VBtoSQL(GA.BaseType)
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_CashState"
              querystring = querystring & " WHERE (CashState.CompanyCode = tmp_CashState.CompanyCode)"
              querystring = querystring & " AND (CashState.InternalRef = tmp_CashState.InternalRef)"
            End If
            ' The UPDATE runs before the INSERT, so it only ever touches rows that existed before
            ' this file.
            bGood = GA.ExecuteQuery(querystring)
          End If

          'OWN data do not exist in the PDA
          If bGood = True Then
            ' The LEFT JOIN with an IS NULL test on the joined side adds only tmp_ rows with no
            ' live row on the same CompanyCode and InternalRef. Example: tmp_CashState holds keys
            ' (C, 1) and (C, 2) and the live table holds (C, 1). The UPDATE above rewrites (C, 1)
            ' and this INSERT adds (C, 2), so each exported row is applied once.
            querystring = "INSERT INTO CashState SELECT tmp_CashState.* FROM tmp_CashState"
            querystring = querystring & " LEFT JOIN  CashState as C"
            querystring = querystring & " ON C.CompanyCode = tmp_CashState.CompanyCode "
            querystring = querystring & " AND C.InternalRef = tmp_CashState.InternalRef"
            querystring = querystring & " WHERE C.InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- PaymentOperation ---
          If bGood = True Then
            ' PaymentOperation rows are keyed on three columns: company, cash state reference and
            ' InternalRef. Both the UPDATE and the INSERT below use that same key.
            querystring = "UPDATE PaymentOperation"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_PaymentOperation"
              querystring = querystring & " ON (PaymentOperation.CompanyCode = tmp_PaymentOperation.CompanyCode)"
              querystring = querystring & " AND (PaymentOperation.CashState_InternalRef = tmp_PaymentOperation.CashState_InternalRef)"
              querystring = querystring & " AND (PaymentOperation.InternalRef = tmp_PaymentOperation.InternalRef)"
            End If
            querystring = querystring & " SET PaymentOperation.TransactionCode = tmp_PaymentOperation.TransactionCode"
            querystring = querystring & ", PaymentOperation.OperationType = tmp_PaymentOperation.OperationType"
            querystring = querystring & ", PaymentOperation.OperationDate = tmp_PaymentOperation.OperationDate"
            querystring = querystring & ", PaymentOperation.PaymentTypeCode = tmp_PaymentOperation.PaymentTypeCode"
            querystring = querystring & ", PaymentOperation.MainCurrencyCode = tmp_PaymentOperation.MainCurrencyCode"
            querystring = querystring & ", PaymentOperation.Amount = tmp_PaymentOperation.Amount"
            querystring = querystring & ", PaymentOperation.Difference = tmp_PaymentOperation.Difference"
            querystring = querystring & ", PaymentOperation.CurrencyCode = tmp_PaymentOperation.CurrencyCode"
            querystring = querystring & ", PaymentOperation.CurrencyAmount = tmp_PaymentOperation.CurrencyAmount"
            querystring = querystring & ", PaymentOperation.ContractCustomerCompanyCode = tmp_PaymentOperation.ContractCustomerCompanyCode"
            querystring = querystring & ", PaymentOperation.ContractCustomerCode = tmp_PaymentOperation.ContractCustomerCode"
            querystring = querystring & ", PaymentOperation.Voucher = tmp_PaymentOperation.Voucher"
            querystring = querystring & ", PaymentOperation.ClientCompanyCode = tmp_PaymentOperation.ClientCompanyCode"
            querystring = querystring & ", PaymentOperation.ClientCode = tmp_PaymentOperation.ClientCode"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_PaymentOperation"
              querystring = querystring & " WHERE (PaymentOperation.CompanyCode = tmp_PaymentOperation.CompanyCode)"
              querystring = querystring & " AND (PaymentOperation.CashState_InternalRef = tmp_PaymentOperation.CashState_InternalRef)"
              querystring = querystring & " AND (PaymentOperation.InternalRef = tmp_PaymentOperation.InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' The alias P is the live table. Any of its key columns being NULL marks a tmp_ row
            ' with no live match. Here InternalRef is the column tested.
            querystring = "INSERT INTO PaymentOperation SELECT tmp_PaymentOperation.* FROM tmp_PaymentOperation"
            querystring = querystring & " LEFT JOIN PaymentOperation as P"
            querystring = querystring & " ON P.CompanyCode = tmp_PaymentOperation.CompanyCode "
            querystring = querystring & " AND P.CashState_InternalRef = tmp_PaymentOperation.CashState_InternalRef "
            querystring = querystring & " AND P.InternalRef = tmp_PaymentOperation.InternalRef"
            querystring = querystring & " WHERE P.InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- SaleOperation ---
          If bGood = True Then
            ' SaleOperation uses the same three-column key as PaymentOperation.
            ' MSaleOperation_CashStateRef is not in this SET list, so an existing live row keeps
            ' its current value of that column.
            querystring = "UPDATE SaleOperation"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_SaleOperation"
              querystring = querystring & " ON (SaleOperation.CompanyCode = tmp_SaleOperation.CompanyCode)"
              querystring = querystring & " AND (SaleOperation.CashState_InternalRef = tmp_SaleOperation.CashState_InternalRef)"
              querystring = querystring & " AND (SaleOperation.InternalRef = tmp_SaleOperation.InternalRef)"
            End If
            querystring = querystring & " SET SaleOperation.CashDeskCode = tmp_SaleOperation.CashDeskCode"
            querystring = querystring & ", SaleOperation.CashDeskModelCode = tmp_SaleOperation.CashDeskModelCode"
            querystring = querystring & ", SaleOperation.UserCode = tmp_SaleOperation.UserCode"
            querystring = querystring & ", SaleOperation.TransactionCode = tmp_SaleOperation.TransactionCode"
            querystring = querystring & ", SaleOperation.OperationType = tmp_SaleOperation.OperationType"
            querystring = querystring & ", SaleOperation.TicketCompanyCode = tmp_SaleOperation.TicketCompanyCode"
            querystring = querystring & ", SaleOperation.TicketCode = tmp_SaleOperation.TicketCode"
            querystring = querystring & ", SaleOperation.TicketMinUnit = tmp_SaleOperation.TicketMinUnit"
            querystring = querystring & ", SaleOperation.TicketUsage = tmp_SaleOperation.TicketUsage"
            querystring = querystring & ", SaleOperation.TicketQuantity = tmp_SaleOperation.TicketQuantity"
            querystring = querystring & ", SaleOperation.MainCurrencyCode = tmp_SaleOperation.MainCurrencyCode"
            querystring = querystring & ", SaleOperation.TicketPrice = tmp_SaleOperation.TicketPrice"
            querystring = querystring & ", SaleOperation.Amount = tmp_SaleOperation.Amount"
            querystring = querystring & ", SaleOperation.Difference = tmp_SaleOperation.Difference"
            querystring = querystring & ", SaleOperation.CurrencyCode = tmp_SaleOperation.CurrencyCode"
            querystring = querystring & ", SaleOperation.CurrencyTicketPrice = tmp_SaleOperation.CurrencyTicketPrice"
            querystring = querystring & ", SaleOperation.CurrencyAmount = tmp_SaleOperation.CurrencyAmount"
            querystring = querystring & ", SaleOperation.RateTax = tmp_SaleOperation.RateTax"
            querystring = querystring & ", SaleOperation.DiscountRate = tmp_SaleOperation.DiscountRate"
            querystring = querystring & ", SaleOperation.PriceGroupCompanyCode = tmp_SaleOperation.PriceGroupCompanyCode"
            querystring = querystring & ", SaleOperation.PriceGroupCode = tmp_SaleOperation.PriceGroupCode"
            querystring = querystring & ", SaleOperation.ContractCustomerCompanyCode = tmp_SaleOperation.ContractCustomerCompanyCode"
            querystring = querystring & ", SaleOperation.ContractCustomerCode = tmp_SaleOperation.ContractCustomerCode"
            querystring = querystring & ", SaleOperation.Voucher = tmp_SaleOperation.Voucher"
            querystring = querystring & ", SaleOperation.ClientCompanyCode = tmp_SaleOperation.ClientCompanyCode"
            querystring = querystring & ", SaleOperation.ClientCode = tmp_SaleOperation.ClientCode"
            querystring = querystring & ", SaleOperation.OrderCompanyCode = tmp_SaleOperation.OrderCompanyCode"
            querystring = querystring & ", SaleOperation.OrderCode = tmp_SaleOperation.OrderCode"
            querystring = querystring & ", SaleOperation.StartValidityDate = tmp_SaleOperation.StartValidityDate"
            querystring = querystring & ", SaleOperation.EndValidityDate = tmp_SaleOperation.EndValidityDate"
            querystring = querystring & ", SaleOperation.RealNumberOfPrinted = tmp_SaleOperation.RealNumberOfPrinted"
            querystring = querystring & ", SaleOperation.RealNumberOfDuplicate = tmp_SaleOperation.RealNumberOfDuplicate"
            querystring = querystring & ", SaleOperation.NumFirstTicket = tmp_SaleOperation.NumFirstTicket"
            querystring = querystring & ", SaleOperation.NumControlTicket = tmp_SaleOperation.NumControlTicket"
            querystring = querystring & ", SaleOperation.BMoreInfo = tmp_SaleOperation.BMoreInfo"
            querystring = querystring & ", SaleOperation.BInvoice = tmp_SaleOperation.BInvoice"
            querystring = querystring & ", SaleOperation.BDiscount = tmp_SaleOperation.BDiscount"
            querystring = querystring & ", SaleOperation.TaxAmount = tmp_SaleOperation.TaxAmount"

            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_SaleOperation"
              querystring = querystring & " WHERE (SaleOperation.CompanyCode = tmp_SaleOperation.CompanyCode)"
              querystring = querystring & " AND (SaleOperation.CashState_InternalRef = tmp_SaleOperation.CashState_InternalRef)"
              querystring = querystring & " AND (SaleOperation.InternalRef = tmp_SaleOperation.InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If

          'OWN data do not exist in the PDA
          'Here we have to take only Non Cancelled Ticket --> WHERE tmp_SaleOperation.mSaleOperation_CashStateRef is Null
          If bGood = True Then
            ' The missing SaleOperation rows are added in two passes, split on
            ' MSaleOperation_CashStateRef. The NULL and NOT NULL filters are complementary, so
            ' each missing tmp_ row is inserted in exactly one pass. Rows with no reference go in
            ' first.
            querystring = "INSERT INTO SaleOperation SELECT tmp_SaleOperation.* FROM tmp_SaleOperation"
            querystring = querystring & " LEFT JOIN SaleOperation AS S"
            querystring = querystring & " ON S.CompanyCode = tmp_SaleOperation.CompanyCode"
            querystring = querystring & " AND S.CashState_InternalRef = tmp_SaleOperation.CashState_InternalRef"
            querystring = querystring & " AND S.InternalRef = tmp_SaleOperation.InternalRef"
            querystring = querystring & " WHERE S.InternalRef IS NULL"
            querystring = querystring & " AND tmp_SaleOperation.MSaleOperation_CashStateRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA

          If bGood = True Then
            ' The second pass adds the missing rows that do carry a MSaleOperation_CashStateRef.
            ' It runs only after the first pass has succeeded.
            querystring = "INSERT INTO SaleOperation SELECT tmp_SaleOperation.* FROM tmp_SaleOperation"
            querystring = querystring & " LEFT JOIN SaleOperation AS S"
            querystring = querystring & " ON S.CompanyCode = tmp_SaleOperation.CompanyCode"
            querystring = querystring & " AND S.CashState_InternalRef = tmp_SaleOperation.CashState_InternalRef"
            querystring = querystring & " AND S.InternalRef = tmp_SaleOperation.InternalRef"
            querystring = querystring & " WHERE S.InternalRef IS NULL"
            querystring = querystring & " AND tmp_SaleOperation.MSaleOperation_CashStateRef IS NOT NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If
          ' --- OrderOperation ---
          If bGood = True Then
            ' Unlike SaleOperation, this SET list includes the MOrderOperation_ and
            ' PaymentOperation_ reference columns, so those references on an existing live row are
            ' replaced by the exported ones.
            querystring = "UPDATE OrderOperation"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_OrderOperation"
              querystring = querystring & " ON (OrderOperation.CompanyCode = tmp_OrderOperation.CompanyCode)"
              querystring = querystring & " AND (OrderOperation.CashState_InternalRef = tmp_OrderOperation.CashState_InternalRef)"
              querystring = querystring & " AND (OrderOperation.InternalRef = tmp_OrderOperation.InternalRef)"
            End If
            querystring = querystring & " SET OrderOperation.CashDeskCode = tmp_OrderOperation.CashDeskCode"
            querystring = querystring & ", OrderOperation.CashDeskModelCode = tmp_OrderOperation.CashDeskModelCode"
            querystring = querystring & ", OrderOperation.UserCode = tmp_OrderOperation.UserCode"
            querystring = querystring & ", OrderOperation.TransactionCode = tmp_OrderOperation.TransactionCode"
            querystring = querystring & ", OrderOperation.OperationType = tmp_OrderOperation.OperationType"
            querystring = querystring & ", OrderOperation.MOrderOperation_CompanyCode = tmp_OrderOperation.MOrderOperation_CompanyCode"
            querystring = querystring & ", OrderOperation.MOrderOperation_CashStateRef = tmp_OrderOperation.MOrderOperation_CashStateRef"
            querystring = querystring & ", OrderOperation.MOrderOperation_InternalRef = tmp_OrderOperation.MOrderOperation_InternalRef"
            querystring = querystring & ", OrderOperation.PaymentOperation_CompanyCode = tmp_OrderOperation.PaymentOperation_CompanyCode"
            querystring = querystring & ", OrderOperation.PaymentOperation_CashStateRef = tmp_OrderOperation.PaymentOperation_CashStateRef"
            querystring = querystring & ", OrderOperation.PaymentOperation_InternalRef = tmp_OrderOperation.PaymentOperation_InternalRef"
            querystring = querystring & ", OrderOperation.OperationDate = tmp_OrderOperation.OperationDate"
            querystring = querystring & ", OrderOperation.TicketCompanyCode = tmp_OrderOperation.TicketCompanyCode"
            querystring = querystring & ", OrderOperation.TicketCode = tmp_OrderOperation.TicketCode"
            querystring = querystring & ", OrderOperation.TicketMinUnit = tmp_OrderOperation.TicketMinUnit"
            querystring = querystring & ", OrderOperation.TicketUsage = tmp_OrderOperation.TicketUsage"
            querystring = querystring & ", OrderOperation.TicketQuantity = tmp_OrderOperation.TicketQuantity"
            querystring = querystring & ", OrderOperation.MainCurrencyCode = tmp_OrderOperation.MainCurrencyCode"
            querystring = querystring & ", OrderOperation.TicketPrice = tmp_OrderOperation.TicketPrice"
            querystring = querystring & ", OrderOperation.Amount = tmp_OrderOperation.Amount"
            querystring = querystring & ", OrderOperation.Difference = tmp_OrderOperation.Difference"
            querystring = querystring & ", OrderOperation.CurrencyCode = tmp_OrderOperation.CurrencyCode"
            querystring = querystring & ", OrderOperation.CurrencyTicketPrice = tmp_OrderOperation.CurrencyTicketPrice"
            querystring = querystring & ", OrderOperation.CurrencyAmount = tmp_OrderOperation.CurrencyAmount"
            querystring = querystring & ", OrderOperation.RateTax = tmp_OrderOperation.RateTax"
            querystring = querystring & ", OrderOperation.DiscountRate = tmp_OrderOperation.DiscountRate"
            querystring = querystring & ", OrderOperation.PriceGroupCompanyCode = tmp_OrderOperation.PriceGroupCompanyCode"
            querystring = querystring & ", OrderOperation.PriceGroupCode = tmp_OrderOperation.PriceGroupCode"
            querystring = querystring & ", OrderOperation.ContractCustomerCompanyCode = tmp_OrderOperation.ContractCustomerCompanyCode"
            querystring = querystring & ", OrderOperation.ContractCustomerCode = tmp_OrderOperation.ContractCustomerCode"
            querystring = querystring & ", OrderOperation.Voucher = tmp_OrderOperation.Voucher"
            querystring = querystring & ", OrderOperation.ClientCompanyCode = tmp_OrderOperation.ClientCompanyCode"
            querystring = querystring & ", OrderOperation.ClientCode = tmp_OrderOperation.ClientCode"
            querystring = querystring & ", OrderOperation.OrderCompanyCode = tmp_OrderOperation.OrderCompanyCode"
            querystring = querystring & ", OrderOperation.OrderCode = tmp_OrderOperation.OrderCode"
            querystring = querystring & ", OrderOperation.StartValidityDate = tmp_OrderOperation.StartValidityDate"
            querystring = querystring & ", OrderOperation.EndValidityDate = tmp_OrderOperation.EndValidityDate"
            querystring = querystring & ", OrderOperation.NumControlTicket = tmp_OrderOperation.NumControlTicket"
            querystring = querystring & ", OrderOperation.BMoreInfo = tmp_OrderOperation.BMoreInfo"
            querystring = querystring & ", OrderOperation.BInvoice = tmp_OrderOperation.BInvoice"
            querystring = querystring & ", OrderOperation.BDiscount = tmp_OrderOperation.BDiscount"
            querystring = querystring & ", OrderOperation.TaxAmount = tmp_OrderOperation.TaxAmount"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_OrderOperation"
              querystring = querystring & " WHERE (OrderOperation.CompanyCode = tmp_OrderOperation.CompanyCode)"
              querystring = querystring & " AND (OrderOperation.CashState_InternalRef = tmp_OrderOperation.CashState_InternalRef)"
              querystring = querystring & " AND (OrderOperation.InternalRef = tmp_OrderOperation.InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          'Here we have to take only Non Cancelled Ticket --> WHERE tmp_OrderOperation.mOrderOperation_CashStateRef is Null
          If bGood = True Then
            ' The same two-pass split as SaleOperation, here on MOrderOperation_CashStateRef. Rows
            ' without a reference are inserted before rows with one.
            querystring = "INSERT INTO OrderOperation SELECT tmp_OrderOperation.* FROM tmp_OrderOperation"
            querystring = querystring & " LEFT JOIN OrderOperation AS O"
            querystring = querystring & " ON O.CompanyCode = tmp_OrderOperation.CompanyCode "
            querystring = querystring & " AND O.CashState_InternalRef = tmp_OrderOperation.CashState_InternalRef"
            querystring = querystring & " AND O.InternalRef = tmp_OrderOperation.InternalRef"
            querystring = querystring & " WHERE O.InternalRef IS NULL"
            querystring = querystring & " AND tmp_OrderOperation.MOrderOperation_CashStateRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          If bGood = True Then
            querystring = "INSERT INTO OrderOperation SELECT tmp_OrderOperation.* FROM tmp_OrderOperation"
            querystring = querystring & " LEFT JOIN OrderOperation AS O"
            querystring = querystring & " ON O.CompanyCode = tmp_OrderOperation.CompanyCode "
            querystring = querystring & " AND O.CashState_InternalRef = tmp_OrderOperation.CashState_InternalRef"
            querystring = querystring & " AND O.InternalRef = tmp_OrderOperation.InternalRef"
            querystring = querystring & " WHERE O.InternalRef IS NULL"
            querystring = querystring & " AND tmp_OrderOperation.MOrderOperation_CashStateRef IS NOT NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- SaleMoreInfo ---
          If bGood = True Then
            ' SaleMoreInfo rows are matched on six columns, including MoreInfoCompanyCode and
            ' MoreInfoCode. A sale can therefore have several info rows, and each one is updated
            ' separately.
            querystring = "UPDATE SaleMoreInfo"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_SaleMoreInfo"
              querystring = querystring & " ON (SaleMoreInfo.SaleOperation_CompanyCode = tmp_SaleMoreInfo.SaleOperation_CompanyCode)"
              querystring = querystring & " AND (SaleMoreInfo.SaleOperation_CashStateRef = tmp_SaleMoreInfo.SaleOperation_CashStateRef)"
              querystring = querystring & " AND (SaleMoreInfo.SaleOperation_InternalRef = tmp_SaleMoreInfo.SaleOperation_InternalRef)"
              querystring = querystring & " AND (SaleMoreInfo.InternalRef = tmp_SaleMoreInfo.InternalRef)"
              querystring = querystring & " AND (SaleMoreInfo.MoreInfoCompanyCode = tmp_SaleMoreInfo.MoreInfoCompanyCode)"
              querystring = querystring & " AND (SaleMoreInfo.MoreInfoCode = tmp_SaleMoreInfo.MoreInfoCode)"
            End If
            querystring = querystring & " SET SaleMoreInfo.Info = tmp_SaleMoreInfo.Info"
            querystring = querystring & ", SaleMoreInfo.Quantity = tmp_SaleMoreInfo.Quantity"
            querystring = querystring & ", SaleMoreInfo.NumOrder = tmp_SaleMoreInfo.NumOrder"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_SaleMoreInfo"
              querystring = querystring & " WHERE (SaleMoreInfo.SaleOperation_CompanyCode = tmp_SaleMoreInfo.SaleOperation_CompanyCode)"
              querystring = querystring & " AND (SaleMoreInfo.SaleOperation_CashStateRef = tmp_SaleMoreInfo.SaleOperation_CashStateRef)"
              querystring = querystring & " AND (SaleMoreInfo.SaleOperation_InternalRef = tmp_SaleMoreInfo.SaleOperation_InternalRef)"
              querystring = querystring & " AND (SaleMoreInfo.InternalRef = tmp_SaleMoreInfo.InternalRef)"
              querystring = querystring & " AND (SaleMoreInfo.MoreInfoCompanyCode = tmp_SaleMoreInfo.MoreInfoCompanyCode)"
              querystring = querystring & " AND (SaleMoreInfo.MoreInfoCode = tmp_SaleMoreInfo.MoreInfoCode)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' The same six-column key is used in the anti-join, so only info rows whose full key
            ' is absent from the live table are added.
            querystring = "INSERT INTO SaleMoreInfo "
            querystring = querystring & " SELECT tmp_SaleMoreInfo.* "
            querystring = querystring & " FROM tmp_SaleMoreInfo"
            querystring = querystring & " LEFT JOIN SaleMoreInfo as SM "
            querystring = querystring & " ON (SM.SaleOperation_CompanyCode = tmp_SaleMoreInfo.SaleOperation_CompanyCode "
            querystring = querystring & " AND SM.SaleOperation_CashStateRef = tmp_SaleMoreInfo.SaleOperation_CashStateRef "
            querystring = querystring & " AND SM.SaleOperation_InternalRef = tmp_SaleMoreInfo.SaleOperation_InternalRef "
            querystring = querystring & " AND SM.InternalRef = tmp_SaleMoreInfo.InternalRef "
            querystring = querystring & " AND SM.MoreInfoCompanyCode = tmp_SaleMoreInfo.MoreInfoCompanyCode "
            querystring = querystring & " AND SM.MoreInfoCode = tmp_SaleMoreInfo.MoreInfoCode)"
            querystring = querystring & " WHERE SM.InternalRef Is NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- Stock ---
          If bGood = True Then
            ' Stock is keyed on cash state, paper and InternalRef, five columns in all. The update
            ' replaces the number range, the quantities and the remark.
            querystring = "UPDATE Stock"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_Stock"
              querystring = querystring & " ON (Stock.CashState_CompanyCode = tmp_Stock.Cashstate_CompanyCode)"
              querystring = querystring & " AND (Stock.CashState_InternalRef = tmp_Stock.CashState_InternalRef)"
              querystring = querystring & " AND (Stock.PaperCompanyCode = tmp_Stock.PaperCompanyCode)"
              querystring = querystring & " AND (Stock.PaperCode = tmp_Stock.PaperCode)"
              querystring = querystring & " AND (Stock.InternalRef = tmp_Stock.InternalRef)"
            End If
            querystring = querystring & " SET Stock.StartNum = tmp_Stock.StartNum"
            querystring = querystring & ", Stock.EndNum = tmp_Stock.EndNum"
            querystring = querystring & ", Stock.Quantity = tmp_Stock.Quantity"
            querystring = querystring & ", Stock.NoPrintedQuantity = tmp_Stock.NoPrintedQuantity"
            querystring = querystring & ", Stock.NPPQRemark = tmp_Stock.NPPQRemark"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_Stock"
              querystring = querystring & " WHERE (Stock.CashState_CompanyCode = tmp_Stock.Cashstate_CompanyCode)"
              querystring = querystring & " AND (Stock.CashState_InternalRef = tmp_Stock.CashState_InternalRef)"
              querystring = querystring & " AND (Stock.PaperCompanyCode = tmp_Stock.PaperCompanyCode)"
              querystring = querystring & " AND (Stock.PaperCode = tmp_Stock.PaperCode)"
              querystring = querystring & " AND (Stock.InternalRef = tmp_Stock.InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' Adds the Stock rows whose five-column key has no live match.
            querystring = "INSERT INTO Stock SELECT tmp_Stock.* FROM tmp_Stock"
            querystring = querystring & " LEFT JOIN Stock AS S "
            querystring = querystring & " ON S.CashState_CompanyCode = tmp_Stock.CashState_CompanyCode"
            querystring = querystring & " AND S.CashState_InternalRef = tmp_Stock.CashState_InternalRef"
            querystring = querystring & " AND S.PaperCompanyCode = tmp_Stock.PaperCompanyCode"
            querystring = querystring & " AND S.PaperCode = tmp_Stock.PaperCode"
            querystring = querystring & " AND S.InternalRef = tmp_Stock.InternalRef"
            querystring = querystring & " WHERE S.InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- PaperManagement ---
          If bGood = True Then
            ' PaperManagement uses the same five-column key as Stock, but only StartNum, EndNum
            ' and Quantity are updated.
            querystring = "UPDATE PaperManagement"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_PaperManagement"
              querystring = querystring & " ON (PaperManagement.CashState_CompanyCode = tmp_PaperManagement.Cashstate_CompanyCode)"
              querystring = querystring & " AND (PaperManagement.CashState_InternalRef = tmp_PaperManagement.CashState_InternalRef)"
              querystring = querystring & " AND (PaperManagement.PaperCompanyCode = tmp_PaperManagement.PaperCompanyCode)"
              querystring = querystring & " AND (PaperManagement.PaperCode = tmp_PaperManagement.PaperCode)"
              querystring = querystring & " AND (PaperManagement.InternalRef = tmp_PaperManagement.InternalRef)"
            End If
            querystring = querystring & " SET PaperManagement.StartNum = tmp_PaperManagement.StartNum"
            querystring = querystring & ", PaperManagement.EndNum = tmp_PaperManagement.EndNum"
            querystring = querystring & ", PaperManagement.Quantity = tmp_PaperManagement.Quantity"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_PaperManagement"
              querystring = querystring & " WHERE (PaperManagement.CashState_CompanyCode = tmp_PaperManagement.Cashstate_CompanyCode)"
              querystring = querystring & " AND (PaperManagement.CashState_InternalRef = tmp_PaperManagement.CashState_InternalRef)"
              querystring = querystring & " AND (PaperManagement.PaperCompanyCode = tmp_PaperManagement.PaperCompanyCode)"
              querystring = querystring & " AND (PaperManagement.PaperCode = tmp_PaperManagement.PaperCode)"
              querystring = querystring & " AND (PaperManagement.InternalRef = tmp_PaperManagement.InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' The unmatched test uses CashState_InternalRef instead of InternalRef. A LEFT JOIN
            ' with no match leaves every column of P NULL, so either column works as long as it is
            ' never NULL in a real live row.
            querystring = "INSERT INTO PaperManagement SELECT tmp_PaperManagement.* FROM tmp_PaperManagement"
            querystring = querystring & " LEFT JOIN PaperManagement P"
            querystring = querystring & " ON P.CashState_CompanyCode = tmp_PaperManagement.CashState_CompanyCode"
            querystring = querystring & " AND P.CashState_InternalRef = tmp_PaperManagement.CashState_InternalRef"
            querystring = querystring & " AND P.PaperCompanyCode = tmp_PaperManagement.PaperCompanyCode"
            querystring = querystring & " AND P.PaperCode = tmp_PaperManagement.PaperCode"
            querystring = querystring & " AND P.InternalRef = tmp_PaperManagement.InternalRef"
            querystring = querystring & " WHERE P.CashState_InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- PaymentMoreInfo ---
          If bGood = True Then
            ' Only Info is updated here. The other non-key columns of PaymentMoreInfo are left as
            ' they are in the live table.
            querystring = "UPDATE PaymentMoreInfo"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_PaymentMoreInfo"
              querystring = querystring & " ON (PaymentMoreInfo.PaymentOperation_CompanyCode = tmp_PaymentMoreInfo.PaymentOperation_CompanyCode)"
              querystring = querystring & " AND (PaymentMoreInfo.PaymentOperation_CashStateRef = tmp_PaymentMoreInfo.PaymentOperation_CashStateRef)"
              querystring = querystring & " AND (PaymentMoreInfo.PaymentOperation_InternalRef = tmp_PaymentMoreInfo.PaymentOperation_InternalRef)"
              querystring = querystring & " AND (PaymentMoreInfo.InternalRef = tmp_PaymentMoreInfo.InternalRef)"
              querystring = querystring & " AND (PaymentMoreInfo.MoreInfoCompanyCode = tmp_PaymentMoreInfo.MoreInfoCompanyCode)"
              querystring = querystring & " AND (PaymentMoreInfo.MoreInfoCode = tmp_PaymentMoreInfo.MoreInfoCode)"
            End If
            querystring = querystring & " SET PaymentMoreInfo.Info = tmp_PaymentMoreInfo.Info"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_PaymentMoreInfo"
              querystring = querystring & " WHERE (PaymentMoreInfo.PaymentOperation_CompanyCode = tmp_PaymentMoreInfo.PaymentOperation_CompanyCode)"
              querystring = querystring & " AND (PaymentMoreInfo.PaymentOperation_CashStateRef = tmp_PaymentMoreInfo.PaymentOperation_CashStateRef)"
              querystring = querystring & " AND (PaymentMoreInfo.PaymentOperation_InternalRef = tmp_PaymentMoreInfo.PaymentOperation_InternalRef)"
              querystring = querystring & " AND (PaymentMoreInfo.InternalRef = tmp_PaymentMoreInfo.InternalRef)"
              querystring = querystring & " AND (PaymentMoreInfo.MoreInfoCompanyCode = tmp_PaymentMoreInfo.MoreInfoCompanyCode)"
              querystring = querystring & " AND (PaymentMoreInfo.MoreInfoCode = tmp_PaymentMoreInfo.MoreInfoCode)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' Adds the PaymentMoreInfo rows whose six-column key is missing from the live table.
            querystring = "INSERT INTO PaymentMoreInfo SELECT tmp_PaymentMoreInfo.* FROM tmp_PaymentMoreInfo"
            querystring = querystring & " LEFT JOIN PaymentMoreInfo AS P"
            querystring = querystring & " ON P.PaymentOperation_CompanyCode = tmp_PaymentMoreInfo.PaymentOperation_CompanyCode"
            querystring = querystring & " AND P.PaymentOperation_CashStateRef = tmp_PaymentMoreInfo.PaymentOperation_CashStateRef"
            querystring = querystring & " AND P.PaymentOperation_InternalRef = tmp_PaymentMoreInfo.PaymentOperation_InternalRef"
            querystring = querystring & " AND P.InternalRef = tmp_PaymentMoreInfo.InternalRef"
            querystring = querystring & " AND P.MoreInfoCompanyCode = tmp_PaymentMoreInfo.MoreInfoCompanyCode"
            querystring = querystring & " AND P.MoreInfoCode = tmp_PaymentMoreInfo.MoreInfoCode"
            querystring = querystring & " WHERE P.InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- OrderMoreInfo ---
          If bGood = True Then
            ' OrderMoreInfo follows the SaleMoreInfo pattern, with the same six-column key shape
            ' and the same three updated columns.
            querystring = "UPDATE OrderMoreInfo"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_OrderMoreInfo"
              querystring = querystring & " ON (OrderMoreInfo.OrderOperation_CompanyCode = tmp_OrderMoreInfo.OrderOperation_CompanyCode)"
              querystring = querystring & " AND (OrderMoreInfo.OrderOperation_CashStateRef = tmp_OrderMoreInfo.OrderOperation_CashStateRef)"
              querystring = querystring & " AND (OrderMoreInfo.OrderOperation_InternalRef = tmp_OrderMoreInfo.OrderOperation_InternalRef)"
              querystring = querystring & " AND (OrderMoreInfo.InternalRef = tmp_OrderMoreInfo.InternalRef)"
              querystring = querystring & " AND (OrderMoreInfo.MoreInfoCompanyCode = tmp_OrderMoreInfo.MoreInfoCompanyCode)"
              querystring = querystring & " AND (OrderMoreInfo.MoreInfoCode = tmp_OrderMoreInfo.MoreInfoCode)"
            End If
            querystring = querystring & " SET OrderMoreInfo.Info = tmp_OrderMoreInfo.Info"
            querystring = querystring & ", OrderMoreInfo.Quantity = tmp_OrderMoreInfo.Quantity"
            querystring = querystring & ", OrderMoreInfo.NumOrder = tmp_OrderMoreInfo.NumOrder"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_OrderMoreInfo"
              querystring = querystring & " WHERE (OrderMoreInfo.OrderOperation_CompanyCode = tmp_OrderMoreInfo.OrderOperation_CompanyCode)"
              querystring = querystring & " AND (OrderMoreInfo.OrderOperation_CashStateRef = tmp_OrderMoreInfo.OrderOperation_CashStateRef)"
              querystring = querystring & " AND (OrderMoreInfo.OrderOperation_InternalRef = tmp_OrderMoreInfo.OrderOperation_InternalRef)"
              querystring = querystring & " AND (OrderMoreInfo.InternalRef = tmp_OrderMoreInfo.InternalRef)"
              querystring = querystring & " AND (OrderMoreInfo.MoreInfoCompanyCode = tmp_OrderMoreInfo.MoreInfoCompanyCode)"
              querystring = querystring & " AND (OrderMoreInfo.MoreInfoCode = tmp_OrderMoreInfo.MoreInfoCode)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' Adds the OrderMoreInfo rows whose six-column key has no live match.
            querystring = "INSERT INTO OrderMoreInfo SELECT tmp_OrderMoreInfo.* FROM tmp_OrderMoreInfo"
            querystring = querystring & " LEFT JOIN OrderMoreInfo AS O"
            querystring = querystring & " ON O.OrderOperation_CompanyCode = tmp_OrderMoreInfo.OrderOperation_CompanyCode"
            querystring = querystring & " AND O.OrderOperation_CashStateRef = tmp_OrderMoreInfo.OrderOperation_CashStateRef"
            querystring = querystring & " AND O.OrderOperation_InternalRef = tmp_OrderMoreInfo.OrderOperation_InternalRef"
            querystring = querystring & " AND O.InternalRef = tmp_OrderMoreInfo.InternalRef"
            querystring = querystring & " AND O.MoreInfoCompanyCode = tmp_OrderMoreInfo.MoreInfoCompanyCode"
            querystring = querystring & " AND O.MoreInfoCode = tmp_OrderMoreInfo.MoreInfoCode"
            querystring = querystring & " WHERE O.InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- SaleOperationInvoice ---
          If bGood = True Then
            ' Invoice links are keyed on the three SaleOperation_ columns only. The update moves
            ' an existing sale onto the invoice code given in the export.
            querystring = "UPDATE SaleOperationInvoice"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_SaleOperationInvoice"
              querystring = querystring & " ON (SaleOperationInvoice.SaleOperation_CompanyCode = tmp_SaleOperationInvoice.SaleOperation_CompanyCode)"
              querystring = querystring & " AND (SaleOperationInvoice.SaleOperation_CashStateRef = tmp_SaleOperationInvoice.SaleOperation_CashStateRef)"
              querystring = querystring & " AND (SaleOperationInvoice.SaleOperation_InternalRef = tmp_SaleOperationInvoice.SaleOperation_InternalRef)"
            End If
            querystring = querystring & " SET SaleOperationInvoice.Invoice_CompanyCode = tmp_SaleOperationInvoice.Invoice_CompanyCode"
            querystring = querystring & ", SaleOperationInvoice.Invoice_Code = tmp_SaleOperationInvoice.Invoice_Code"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_SaleOperationInvoice"
              querystring = querystring & " WHERE (SaleOperationInvoice.SaleOperation_CompanyCode = tmp_SaleOperationInvoice.SaleOperation_CompanyCode)"
              querystring = querystring & " AND (SaleOperationInvoice.SaleOperation_CashStateRef = tmp_SaleOperationInvoice.SaleOperation_CashStateRef)"
              querystring = querystring & " AND (SaleOperationInvoice.SaleOperation_InternalRef = tmp_SaleOperationInvoice.SaleOperation_InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' Any sale key already present is skipped here, whatever its invoice. Those rows were
            ' brought in line by the UPDATE just before.
            querystring = "INSERT INTO SaleOperationInvoice SELECT tmp_SaleOperationInvoice.* FROM tmp_SaleOperationInvoice"
            querystring = querystring & " LEFT JOIN SaleOperationInvoice AS S"
            querystring = querystring & " ON S.SaleOperation_CompanyCode = tmp_SaleOperationInvoice.SaleOperation_CompanyCode"
            querystring = querystring & " AND S.SaleOperation_CashStateRef = tmp_SaleOperationInvoice.SaleOperation_CashStateRef"
            querystring = querystring & " AND S.SaleOperation_InternalRef = tmp_SaleOperationInvoice.SaleOperation_InternalRef"
            querystring = querystring & " WHERE S.SaleOperation_InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- OrderOperationInvoice ---
          If bGood = True Then
            ' The same invoice-link update for orders, keyed on the three OrderOperation_ columns.
            querystring = "UPDATE OrderOperationInvoice"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_OrderOperationInvoice"
              querystring = querystring & " ON (OrderOperationInvoice.OrderOperation_CompanyCode = tmp_OrderOperationInvoice.OrderOperation_CompanyCode)"
              querystring = querystring & " AND (OrderOperationInvoice.OrderOperation_CashStateRef = tmp_OrderOperationInvoice.OrderOperation_CashStateRef)"
              querystring = querystring & " AND (OrderOperationInvoice.OrderOperation_InternalRef = tmp_OrderOperationInvoice.OrderOperation_InternalRef)"
            End If
            querystring = querystring & " SET OrderOperationInvoice.Invoice_CompanyCode = tmp_OrderOperationInvoice.Invoice_CompanyCode"
            querystring = querystring & ", OrderOperationInvoice.Invoice_Code = tmp_OrderOperationInvoice.Invoice_Code"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_OrderOperationInvoice"
              querystring = querystring & " WHERE (OrderOperationInvoice.OrderOperation_CompanyCode = tmp_OrderOperationInvoice.OrderOperation_CompanyCode)"
              querystring = querystring & " AND (OrderOperationInvoice.OrderOperation_CashStateRef = tmp_OrderOperationInvoice.OrderOperation_CashStateRef)"
              querystring = querystring & " AND (OrderOperationInvoice.OrderOperation_InternalRef = tmp_OrderOperationInvoice.OrderOperation_InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' Adds order invoice links only for order keys that have no link yet.
            querystring = "INSERT INTO OrderOperationInvoice SELECT tmp_OrderOperationInvoice.* FROM tmp_OrderOperationInvoice"
            querystring = querystring & " LEFT JOIN OrderOperationInvoice AS O"
            querystring = querystring & " ON O.OrderOperation_CompanyCode = tmp_OrderOperationInvoice.OrderOperation_CompanyCode"
            querystring = querystring & " AND O.OrderOperation_CashStateRef = tmp_OrderOperationInvoice.OrderOperation_CashStateRef"
            querystring = querystring & " AND O.OrderOperation_InternalRef = tmp_OrderOperationInvoice.OrderOperation_InternalRef"
            querystring = querystring & " WHERE O.OrderOperation_InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- PaymentOperationInvoice ---
          If bGood = True Then
            ' Payment invoice links are updated on the three PaymentOperation_ columns. The insert
            ' below also matches on the invoice columns.
            querystring = "UPDATE PaymentOperationInvoice"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_PaymentOperationInvoice"
              querystring = querystring & " ON (PaymentOperationInvoice.PaymentOperation_CompanyCode = tmp_PaymentOperationInvoice.PaymentOperation_CompanyCode)"
              querystring = querystring & " AND (PaymentOperationInvoice.PaymentOperation_CashStateRef = tmp_PaymentOperationInvoice.PaymentOperation_CashStateRef)"
              querystring = querystring & " AND (PaymentOperationInvoice.PaymentOperation_InternalRef = tmp_PaymentOperationInvoice.PaymentOperation_InternalRef)"
            End If
            querystring = querystring & " SET PaymentOperationInvoice.Invoice_CompanyCode = tmp_PaymentOperationInvoice.Invoice_CompanyCode"
            querystring = querystring & ", PaymentOperationInvoice.Invoice_Code = tmp_PaymentOperationInvoice.Invoice_Code"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_PaymentOperationInvoice"
              querystring = querystring & " WHERE (PaymentOperationInvoice.PaymentOperation_CompanyCode = tmp_PaymentOperationInvoice.PaymentOperation_CompanyCode)"
              querystring = querystring & " AND (PaymentOperationInvoice.PaymentOperation_CashStateRef = tmp_PaymentOperationInvoice.PaymentOperation_CashStateRef)"
              querystring = querystring & " AND (PaymentOperationInvoice.PaymentOperation_InternalRef = tmp_PaymentOperationInvoice.PaymentOperation_InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' The join includes Invoice_CompanyCode and Invoice_Code. Because the UPDATE above has
            ' already copied those columns onto each matching live row, a payment key with one
            ' exported row matches here and is not added again. Only payment keys with no live row
            ' at all are inserted.
            querystring = "INSERT INTO PaymentOperationInvoice SELECT tmp_PaymentOperationInvoice.* FROM tmp_PaymentOperationInvoice"
            querystring = querystring & " LEFT JOIN PaymentOperationInvoice as P"
            querystring = querystring & " ON P.PaymentOperation_CompanyCode = tmp_PaymentOperationInvoice.PaymentOperation_CompanyCode"
            querystring = querystring & " AND P.PaymentOperation_CashStateRef = tmp_PaymentOperationInvoice.PaymentOperation_CashStateRef"
            querystring = querystring & " AND P.PaymentOperation_InternalRef = tmp_PaymentOperationInvoice.PaymentOperation_InternalRef"
            querystring = querystring & " AND P.Invoice_CompanyCode = tmp_PaymentOperationInvoice.Invoice_CompanyCode"
            querystring = querystring & " AND P.Invoice_Code = tmp_PaymentOperationInvoice.Invoice_Code"
            querystring = querystring & " WHERE P.PaymentOperation_InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- SaleOperationDiscountInvoice ---
          If bGood = True Then
            ' The update for sale discount invoice links, keyed on the three SaleOperation_
            ' columns, the same as SaleOperationInvoice.
            querystring = "UPDATE SaleOperationDiscountInvoice"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_SaleOperationDiscountInvoice"
              querystring = querystring & " ON (SaleOperationDiscountInvoice.SaleOperation_CompanyCode = tmp_SaleOperationDiscountInvoice.SaleOperation_CompanyCode)"
              querystring = querystring & " AND (SaleOperationDiscountInvoice.SaleOperation_CashStateRef = tmp_SaleOperationDiscountInvoice.SaleOperation_CashStateRef)"
              querystring = querystring & " AND (SaleOperationDiscountInvoice.SaleOperation_InternalRef = tmp_SaleOperationDiscountInvoice.SaleOperation_InternalRef)"
            End If
            querystring = querystring & " SET SaleOperationDiscountInvoice.Invoice_CompanyCode = tmp_SaleOperationDiscountInvoice.Invoice_CompanyCode"
            querystring = querystring & ", SaleOperationDiscountInvoice.Invoice_Code = tmp_SaleOperationDiscountInvoice.Invoice_Code"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_SaleOperationDiscountInvoice"
              querystring = querystring & " WHERE (SaleOperationDiscountInvoice.SaleOperation_CompanyCode = tmp_SaleOperationDiscountInvoice.SaleOperation_CompanyCode)"
              querystring = querystring & " AND (SaleOperationDiscountInvoice.SaleOperation_CashStateRef = tmp_SaleOperationDiscountInvoice.SaleOperation_CashStateRef)"
              querystring = querystring & " AND (SaleOperationDiscountInvoice.SaleOperation_InternalRef = tmp_SaleOperationDiscountInvoice.SaleOperation_InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' Adds discount invoice links only for sale keys that have none yet.
            querystring = "INSERT INTO SaleOperationDiscountInvoice SELECT tmp_SaleOperationDiscountInvoice.* FROM tmp_SaleOperationDiscountInvoice"
            querystring = querystring & " LEFT JOIN SaleOperationDiscountInvoice AS S"
            querystring = querystring & " ON S.SaleOperation_CompanyCode = tmp_SaleOperationDiscountInvoice.SaleOperation_CompanyCode"
            querystring = querystring & " AND S.SaleOperation_CashStateRef = tmp_SaleOperationDiscountInvoice.SaleOperation_CashStateRef"
            querystring = querystring & " AND S.SaleOperation_InternalRef = tmp_SaleOperationDiscountInvoice.SaleOperation_InternalRef"
            querystring = querystring & " WHERE S.SaleOperation_InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- OrderOperationDiscountInvoice ---
          If bGood = True Then
            ' The update for order discount invoice links, keyed on the three OrderOperation_
            ' columns.
            querystring = "UPDATE OrderOperationDiscountInvoice"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_OrderOperationDiscountInvoice"
              querystring = querystring & " ON (OrderOperationDiscountInvoice.OrderOperation_CompanyCode = tmp_OrderOperationDiscountInvoice.OrderOperation_CompanyCode)"
              querystring = querystring & " AND (OrderOperationDiscountInvoice.OrderOperation_CashStateRef = tmp_OrderOperationDiscountInvoice.OrderOperation_CashStateRef)"
              querystring = querystring & " AND (OrderOperationDiscountInvoice.OrderOperation_InternalRef = tmp_OrderOperationDiscountInvoice.OrderOperation_InternalRef)"
            End If
            querystring = querystring & " SET OrderOperationDiscountInvoice.Invoice_CompanyCode = tmp_OrderOperationDiscountInvoice.Invoice_CompanyCode"
            querystring = querystring & ", OrderOperationDiscountInvoice.Invoice_Code = tmp_OrderOperationDiscountInvoice.Invoice_Code"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_OrderOperationDiscountInvoice"
              querystring = querystring & " WHERE (OrderOperationDiscountInvoice.OrderOperation_CompanyCode = tmp_OrderOperationDiscountInvoice.OrderOperation_CompanyCode)"
              querystring = querystring & " AND (OrderOperationDiscountInvoice.OrderOperation_CashStateRef = tmp_OrderOperationDiscountInvoice.OrderOperation_CashStateRef)"
              querystring = querystring & " AND (OrderOperationDiscountInvoice.OrderOperation_InternalRef = tmp_OrderOperationDiscountInvoice.OrderOperation_InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' Adds order discount invoice links only for order keys that have none yet.
            querystring = "INSERT INTO OrderOperationDiscountInvoice SELECT tmp_OrderOperationDiscountInvoice.* FROM tmp_OrderOperationDiscountInvoice"
            querystring = querystring & " LEFT JOIN OrderOperationDiscountInvoice AS O"
            querystring = querystring & " ON O.OrderOperation_CompanyCode = tmp_OrderOperationDiscountInvoice.OrderOperation_CompanyCode"
            querystring = querystring & " AND O.OrderOperation_CashStateRef = tmp_OrderOperationDiscountInvoice.OrderOperation_CashStateRef"
            querystring = querystring & " AND O.OrderOperation_InternalRef = tmp_OrderOperationDiscountInvoice.OrderOperation_InternalRef"
            querystring = querystring & " WHERE O.OrderOperation_InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- CreditTemposki ---
          If bGood = True Then
            ' CreditTemposki rows are matched on CompanyCode, CashState_InternalRef and
            ' InternalRef. The card, bar code and credit columns are replaced from the export.
            querystring = "UPDATE CreditTemposki"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_CreditTemposki"
              querystring = querystring & " ON (CreditTemposki.CompanyCode = tmp_CreditTemposki.CompanyCode)"
              querystring = querystring & " AND (CreditTemposki.CashState_InternalRef = tmp_CreditTemposki.CashState_InternalRef)"
              querystring = querystring & " AND (CreditTemposki.InternalRef = tmp_CreditTemposki.InternalRef)"
            End If
            querystring = querystring & " SET CreditTemposki.TransactionCode = tmp_CreditTemposki.TransactionCode"
            querystring = querystring & ", CreditTemposki.OperationDate = tmp_CreditTemposki.OperationDate"
            querystring = querystring & ", CreditTemposki.CardNumber = tmp_CreditTemposki.CardNumber"
            querystring = querystring & ", CreditTemposki.BarCode = tmp_CreditTemposki.BarCode"
            querystring = querystring & ", CreditTemposki.Credit = tmp_CreditTemposki.Credit"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_CreditTemposki"
              querystring = querystring & " WHERE (CreditTemposki.CompanyCode = tmp_CreditTemposki.CompanyCode)"
              querystring = querystring & " AND (CreditTemposki.CashState_InternalRef = tmp_CreditTemposki.CashState_InternalRef)"
              querystring = querystring & " AND (CreditTemposki.InternalRef = tmp_CreditTemposki.InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' Adds the credit rows whose three-column key is missing from the live table.
            querystring = "INSERT INTO CreditTemposki SELECT tmp_CreditTemposki.* FROM tmp_CreditTemposki"
            querystring = querystring & " LEFT JOIN CreditTemposki AS C"
            querystring = querystring & " ON C.CompanyCode = tmp_CreditTemposki.CompanyCode"
            querystring = querystring & " AND C.CashState_InternalRef = tmp_CreditTemposki.CashState_InternalRef"
            querystring = querystring & " AND C.InternalRef = tmp_CreditTemposki.InternalRef"
            querystring = querystring & " WHERE C.InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- SaleCancel ---
          If bGood = True Then
            ' SaleCancel has no UPDATE step, only an insert. All five columns are in the join, so
            ' a row identical on those columns is skipped and any row that differs in one of them
            ' is added as a new row.
            querystring = "INSERT INTO SaleCancel SELECT tmp_SaleCancel.* FROM tmp_SaleCancel"
            querystring = querystring & " LEFT JOIN SaleCancel AS S"
            querystring = querystring & " ON S.SCashState_InternalRef = tmp_SaleCancel.SCashState_InternalRef"
            querystring = querystring & " AND S.SaleInternalRef = tmp_SaleCancel.SaleInternalRef"
            querystring = querystring & " AND S.CCashState_InternalRef = tmp_SaleCancel.CCashState_InternalRef"
            querystring = querystring & " AND S.CancelInternalRef = tmp_SaleCancel.CancelInternalRef"
            querystring = querystring & " AND S.NumTicket = tmp_SaleCancel.NumTicket"
            querystring = querystring & " WHERE S.NumTicket IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- SErrors ---
          If bGood = True Then
            ' SErrors is matched on four columns, including ErrorInternalRef. Several error rows
            ' under one InternalRef are therefore updated one by one.
            querystring = "UPDATE SErrors"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_SErrors"
              querystring = querystring & " ON (SErrors.CompanyCode = tmp_SErrors.CompanyCode)"
              querystring = querystring & " AND (SErrors.SCashState_InternalRef = tmp_SErrors.SCashState_InternalRef)"
              querystring = querystring & " AND (SErrors.InternalRef = tmp_SErrors.InternalRef)"
              querystring = querystring & " AND (SErrors.ErrorInternalRef = tmp_SErrors.ErrorInternalRef)"
            End If
            querystring = querystring & " SET SErrors.ErrorDate = tmp_SErrors.ErrorDate"
            querystring = querystring & ", SErrors.TransactionCode = tmp_SErrors.TransactionCode"
            querystring = querystring & ", SErrors.TicketNumber = tmp_SErrors.TicketNumber"
            querystring = querystring & ", SErrors.Source = tmp_SErrors.Source"
            querystring = querystring & ", SErrors.PrinterCode = tmp_SErrors.PrinterCode"
            querystring = querystring & ", SErrors.PrinterTypeCode = tmp_SErrors.PrinterTypeCode"
            querystring = querystring & ", SErrors.PrinterLabel = tmp_SErrors.PrinterLabel"
            querystring = querystring & ", SErrors.ErrorCode = tmp_SErrors.ErrorCode"
            querystring = querystring & ", SErrors.Label = tmp_SErrors.Label"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_SErrors"
              querystring = querystring & " WHERE (SErrors.CompanyCode = tmp_SErrors.CompanyCode)"
              querystring = querystring & " AND (SErrors.SCashState_InternalRef = tmp_SErrors.SCashState_InternalRef)"
              querystring = querystring & " AND (SErrors.InternalRef = tmp_SErrors.InternalRef)"
              querystring = querystring & " AND (SErrors.ErrorInternalRef = tmp_SErrors.ErrorInternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' The IS NULL test is on ErrorInternalRef, the last key column. A row is added only
            ' when no live row matches all four columns.
            querystring = "INSERT INTO SErrors SELECT tmp_SErrors.* FROM tmp_SErrors"
            querystring = querystring & " LEFT JOIN SErrors AS S"
            querystring = querystring & " ON S.CompanyCode = tmp_SErrors.CompanyCode"
            querystring = querystring & " AND S.SCashState_InternalRef = tmp_SErrors.SCashState_InternalRef"
            querystring = querystring & " AND S.InternalRef = tmp_SErrors.InternalRef"
            querystring = querystring & " AND S.ErrorInternalRef = tmp_SErrors.ErrorInternalRef"
            querystring = querystring & " WHERE S.ErrorInternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          ' --- RecycledKeycard ---
          If bGood = True Then
            ' RecycledKeycard is matched on three columns. Only SerialNumber and RecycledDate are
            ' replaced.
            querystring = "UPDATE RecycledKeycard"
            If GA.BaseType = EDBDriverType.EDBDTAccess Then
              querystring = querystring & " INNER JOIN tmp_RecycledKeycard"
              querystring = querystring & " ON (RecycledKeycard.CompanyCode = tmp_RecycledKeycard.CompanyCode)"
              querystring = querystring & " AND (RecycledKeycard.SCashState_InternalRef = tmp_RecycledKeycard.SCashState_InternalRef)"
              querystring = querystring & " AND (RecycledKeycard.InternalRef = tmp_RecycledKeycard.InternalRef)"
            End If
            querystring = querystring & " SET RecycledKeycard.SerialNumber = tmp_RecycledKeycard.SerialNumber"
            querystring = querystring & ", RecycledKeycard.RecycledDate = tmp_RecycledKeycard.RecycledDate"
            If GA.BaseType = EDBDriverType.EDBDTSQLServer Then
              querystring = querystring & " FROM tmp_RecycledKeycard"
              querystring = querystring & " WHERE (RecycledKeycard.CompanyCode = tmp_RecycledKeycard.CompanyCode)"
              querystring = querystring & " AND (RecycledKeycard.SCashState_InternalRef = tmp_RecycledKeycard.SCashState_InternalRef)"
              querystring = querystring & " AND (RecycledKeycard.InternalRef = tmp_RecycledKeycard.InternalRef)"
            End If
            bGood = GA.ExecuteQuery(querystring)
          End If
          'OWN data do not exist in the PDA
          If bGood = True Then
            ' Adds the keycard rows whose three-column key has no live match. This is the last of
            ' the merge statements inside the second transaction.
            querystring = "INSERT INTO RecycledKeycard SELECT tmp_RecycledKeycard.* FROM tmp_RecycledKeycard"
            querystring = querystring & " LEFT JOIN RecycledKeycard AS R"
            querystring = querystring & " ON R.CompanyCode = tmp_RecycledKeycard.CompanyCode"
            querystring = querystring & " AND R.SCashState_InternalRef = tmp_RecycledKeycard.SCashState_InternalRef"
            querystring = querystring & " AND R.InternalRef = tmp_RecycledKeycard.InternalRef"
            querystring = querystring & " WHERE R.InternalRef IS NULL"
            bGood = GA.ExecuteQuery(querystring)
          End If

          If bGood = True Then
            ' The commit result decides the outcome. A commit that fails skips the drop and falls
            ' through to EFRBasicError, which leaves the tmp_ tables in place for the next
            ' DropTmpTable call.
            bGood = GA.EndTransaction(bGood)
            If bGood = True Then
              ' The tmp_ tables are dropped only after a successful commit, outside any
              ' transaction. The results of these drops do not change the EFROk return.
              Call DropTmpTable()
              Return EFunctionReturn.EFROk
            End If
          Else
            ' Any failed merge statement ends the second transaction with False and falls through
            ' to EFRBasicError.
            Call GA.EndTransaction(bGood)
          End If
        End If
      End If
    End If
    ' Shared exit for every failure that is not handled earlier, from a failed Init to a failed
    ' commit.
    TmpCFG.Dispose()
    UpdateFromGImportExport = EFunctionReturn.EFRBasicError
  End Function

  ' Drops all eighteen tmp_ tables and ignores each result, so a table that does not exist does
  ' not stop the others. The list must match the SELECT INTO statements of UpdateFromGImportExport.
  Private Sub DropTmpTable()
    ' Called twice by UpdateFromGImportExport: before the first BeginTransaction and after the
    ' final commit. Both calls therefore run outside any transaction begun in this class.
    Dim tmpQuery As String
    ' The tables are dropped in the same order they are created. Each DROP stands alone, so
    ' changing this order has no effect on the outcome.
    tmpQuery = "DROP TABLE tmp_CashState"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_PaymentOperation"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_SaleOperation"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_OrderOperation"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_SaleMoreInfo"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_Stock"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_PaperManagement"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_PaymentMoreInfo"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_OrderMoreInfo"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_SaleOperationInvoice"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_OrderOperationInvoice"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_PaymentOperationInvoice"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_SaleOperationDiscountInvoice"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_OrderOperationDiscountInvoice"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_CreditTemposki"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_SaleCancel"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_SErrors"
    Call GA.ExecuteQuery(tmpQuery)
    tmpQuery = "DROP TABLE tmp_RecycledKeycard"
    Call GA.ExecuteQuery(tmpQuery)
  End Sub
  ''' <summary>
  ''' Blocks until the row count of LinkedTable, read through GA, equals the RecordCount of
  ''' RootTable in l_TmpBase. It returns at once when that RecordCount is zero or less, and it
  ''' leaves the loop early if the count query fails. Example: a total of 120 with counts of 80 and
  ''' then 120 exits after the second pass, having paused twice.
  ''' </summary>
  Private Sub WaitUntilLinkOK(ByRef l_TmpBase As GMDBDAO, ByRef RootTable As String, ByRef LinkedTable As String)
    Dim l_total As Integer
    Dim l_linked As Integer
    Dim l_daoSet As GMDBResultSet = Nothing

    ' The expected total is read once and not re-read, so rows added to RootTable during the wait
    ' are not counted.
    l_total = l_TmpBase.Base.TableDefs(RootTable).RecordCount
    If l_total > 0 Then
      Do
        ' A failed count query ends the wait instead of repeating the query.
        If GA.ExecuteQueryWithResultNoNbr("SELECT count(*) as Nbr FROM " & LinkedTable, l_daoSet) = False Then Exit Do
        ' Holds the latest count. The loop condition compares it with the fixed total after the
        ' pause below.
        l_linked = l_daoSet.rdoColumns("Nbr").Value
        ' Pauses between counts, so the linked table is queried at most once per pass.
        GB.FSystem.Sleep(500)
        ' Lets the application process pending window messages while the wait goes on, so the user
        ' interface stays responsive.
        System.Windows.Forms.Application.DoEvents()
      Loop While l_linked <> l_total
    End If

  End Sub

End Class
