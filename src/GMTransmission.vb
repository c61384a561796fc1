Imports GBasic
Imports GBasic.GDeclaration

Public Class GMTransmission
    ''' <summary>
    ''' Message labels for GTI.Error.Init. Each is passed together with MMessage when a lookup, a
    ''' listing or a file deletion fails. The call receives the explicit numeric value, not the
    ''' name, so changing a number changes what the error call gets.
    ''' </summary>
    Private Enum ELabel
        EFindTransmissionState = 0
        EFindTransmissionConfig = 2
        ETransmitGD = 3
        ENetworkTransmitAD1 = 4
        ETransmissionTitle = 6
        EConfirmNetworkTransmission = 7
        ENetworkTransmitAD2 = 8
        ETransmitIni = 9
        EFindSCTransmissionState = 10
        EUsedTransmitGD = 11
        ENetworkTransmitAD3 = 12
        ENetworkTransmitAD4 = 13
        EWRITETransmitGDByDiskette = 14
        ECREATTransmitGDByDiskette = 15
        EOUTReceptionByDiskette = 16
        EOPENReceptionByDiskette = 17
        EFORMTransmitGDByDiskette = 18
        EWRITETransmitIniByDiskette = 20
        ECREATTransmitIniByDiskette = 21
        EFORMTransmitIniByDiskette = 22
        EABORTTransmitGDByDiskette = 23
        EDisketteTransmitAD = 24
        ESKIPReceptionByDiskette = 25
        EGetGDCashDesks = 31
        EGetAllConfiguredCashDesks = 32
        EGetCashStateCashDesks = 33
        ECopyCashDeskNetOk = 34
        EScrubKillError = 35
    End Enum

#Region "Found in databases : TransmissionState"
    ''' <summary>
    ''' Rewrites only TransmissionDate on the row matched by CashDeskCode and TFunction. The date is
    ''' formatted for MDB.BaseType, so the SQL literal follows the connected database type. If no
    ''' row matches, this method does not detect it; the result is whatever ExecuteQuery returns.
    ''' </summary>
    Public Function UpdateTransmissionState(ByVal TransmissionState As GTransmissionState, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True

        SQLQuery = "Update TransmissionState set" & _
                   " TransmissionDate=" & TransmissionState.TransmissionDate.DateTimeVBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & " where CashDeskCode =" & TransmissionState.CashDeskCode.VBtoSQL
        ' CStr on the TFunction value writes its number into the SQL text.
        SQLQuery = SQLQuery & " and TFunction=" & CStr(TransmissionState.TFunction)

        ' With GCommit the method owns its transaction. If BeginTransaction fails, the query is
        ' skipped and b stays False. EndTransaction receives b, so the statement's outcome decides
        ' how the transaction ends. Without GCommit the statement runs inside whatever transaction
        ' the caller already has open.
        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)

        ' A failure only fills the Class, Method and Info context fields of GTI.Error. The caller
        ' sees just False.
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "UpdateTransmissionState"
            GTI.Error.Info = TransmissionState.CashDeskCode.Value & " " & TransmissionState.TransmissionDate.Value
        End If

        UpdateTransmissionState = b

    End Function

    ''' <summary>
    ''' Same GCommit handling as UpdateTransmissionState. Here the row is matched by CompanyCode and
    ''' TFunction instead of by cash desk.
    ''' </summary>
    Public Function UpdatePartialTransDate(ByVal PartTransDate As GPartialTransDate, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True

        SQLQuery = "Update PartialTransDate set" & _
                   " TransmissionDate=" & PartTransDate.TransmissionDate.DateTimeVBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & " where CompanyCode =" & PartTransDate.CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & " and TFunction=" & CStr(PartTransDate.TFunction)

        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)

        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "UpdatePartialTransDate"
            GTI.Error.Info = PartTransDate.TransmissionDate.Value
        End If

        UpdatePartialTransDate = b

    End Function

    ''' <summary>
    ''' Loads the single PartialTransDate row for a company and function into the ByRef
    ''' PartTransDate. It returns True only when exactly one row comes back.
    ''' </summary>
    Public Function FindPartialTransDate(ByVal CompanyCode As GBString, ByVal TFunction As Short, ByRef PartTransDate As GPartialTransDate) As Boolean
        Dim MyResult As GMDBResultSet = Nothing
        Dim b As Boolean
        Dim SQLQuery As String
        Dim NbItems As Integer

        b = True

        SQLQuery = "SELECT CompanyCode,TFunction,TransmissionDate"

        SQLQuery = SQLQuery & " FROM PartialTransDate"

        ' VBtoSQLEgal supplies the comparison itself, which is why no "=" is written before it.
        ' The other lookups here write "=" and then VBtoSQL.
        SQLQuery = SQLQuery & " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
        SQLQuery = SQLQuery & " AND TFunction =" & CStr(TFunction)

        b = MDB.ExecuteQueryWithResult(SQLQuery, MyResult, NbItems)
        If b Then
            ' Both zero rows and duplicates fail here. Unlike FindTransmissionState, this path
            ' leaves GTI.Error untouched, and PartTransDate keeps its previous contents.
            If NbItems <> 1 Then
                b = False
            Else
                ' CompanyCode and TFunction are copied from the arguments. Only TransmissionDate
                ' is read from the row.
                PartTransDate.CompanyCode.Value = CompanyCode.Value
                PartTransDate.TFunction = TFunction
                PartTransDate.TransmissionDate.Value = MyResult.rdoColumns("TransmissionDate").Value
            End If
        End If
        If Not (MyResult Is Nothing) Then MyResult.Close()
        FindPartialTransDate = b

    End Function

#End Region

#Region "Found in databases : SCTransmissionState"
    ''' <summary>
    ''' Matches the row by CompanyCode and NameConfig and overwrites TypeConfig, CashDeskCode and
    ''' TransmissionDate. CashDeskCode is a data column here, not part of the match, so one update
    ''' can move a configuration to another cash desk. The GCommit handling is the same as in
    ''' UpdateTransmissionState.
    ''' </summary>
    Public Function UpdateSCTransmissionState(ByVal SCTransmissionState As GSCTransmissionState, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True

        SQLQuery = "UPDATE SCTransmissionState" & _
                   " SET TypeConfig=" & CStr(SCTransmissionState.TypeConfig) & _
                   ", CashDeskCode=" & SCTransmissionState.CashDeskCode.VBtoSQL & _
                   ", TransmissionDate=" & SCTransmissionState.TransmissionDate.DateTimeVBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & " WHERE CompanyCode=" & SCTransmissionState.CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & " AND NameConfig=" & SCTransmissionState.NameConfig.VBtoSQL

        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)

        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "UpdateSCTransmissionState"
            GTI.Error.Info = SCTransmissionState.CompanyCode.Value & " " & SCTransmissionState.CashDeskCode.Value
        End If

        UpdateSCTransmissionState = b

    End Function

#End Region

    ''' <summary>
    ''' Fills the ByRef TransmissionState from the unique row for a cash desk and direction. It
    ''' returns False on a query failure or on any row count other than one.
    ''' </summary>
    Public Function FindTransmissionState(ByVal CashDeskCode As GBString, ByVal TFunction As GTransmissionModel.ETransmissionDirection, ByRef TransmissionState As GTransmissionState) As Boolean

        Dim MyResult As GMDBResultSet = Nothing
        Dim b As Boolean
        Dim SQLQuery As String
        Dim NbItems As Integer

        b = True

        SQLQuery = "SELECT CashDeskCode,TFunction,TransmissionDate"

        SQLQuery = SQLQuery & " FROM TransmissionState"

        SQLQuery = SQLQuery & " WHERE CashDeskCode =" & CashDeskCode.VBtoSQL

        SQLQuery = SQLQuery & " AND TFunction=" & CStr(TFunction)

        b = MDB.ExecuteQueryWithResult(SQLQuery, MyResult, NbItems)
        If b Then
            ' Zero rows and duplicates are reported the same way: GTI.Error is initialised with
            ' the EFindTransmissionState label and the cash desk code as context.
            If NbItems <> 1 Then
                GTI.Error.Init(MMessage, 1, ELabel.EFindTransmissionState,
                    EErrorLevel.EError, "GMTransmission", "FindTransmissionState", CashDeskCode.Value)
                b = False
            Else
                ' CashDeskCode goes through SQLToVB, which converts the raw column value into the
                ' GBString. The enum and the date are assigned straight from the column.
                TransmissionState.CashDeskCode.SQLToVB(MyResult.rdoColumns("CashDeskCode").Value)
                TransmissionState.TFunction = MyResult.rdoColumns("TFunction").Value
                TransmissionState.TransmissionDate.Value = MyResult.rdoColumns("TransmissionDate").Value
            End If
        End If
        MyResult.Close()

        FindTransmissionState = b

    End Function

    ''' <summary>
    ''' Looks up one SCTransmissionState row by company and configuration name. On success every
    ''' column is copied into the ByRef argument; otherwise False is returned with an
    ''' EFindSCTransmissionState error.
    ''' </summary>
    Public Function FindSCTransmissionState(ByVal CompanyCode As GBString, ByVal NameConfig As GBString,
            ByRef SCTransmissionState As GSCTransmissionState) As Boolean

        Dim MyResult As GMDBResultSet = Nothing
        Dim b As Boolean
        Dim SQLQuery As String
        Dim NbItems As Integer

        b = True

        SQLQuery = "SELECT CompanyCode,NameConfig,TypeConfig,CashDeskCode,TransmissionDate"

        SQLQuery = SQLQuery & " FROM SCTransmissionState"

        SQLQuery = SQLQuery & " WHERE CompanyCode =" & CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & " AND NameConfig=" & NameConfig.VBtoSQL

        b = MDB.ExecuteQueryWithResult(SQLQuery, MyResult, NbItems)
        If b Then
            ' Exactly one row is required, so duplicate configuration names are treated as a
            ' failure just like a missing one.
            If NbItems <> 1 Then

                GTI.Error.Init(MMessage, 1, ELabel.EFindSCTransmissionState, _
                    EErrorLevel.EError, "GMTransmission", "FindSCTransmissionState", _
                    CompanyCode.Value)
                b = False
            Else
                SCTransmissionState.CompanyCode.SQLToVB(MyResult.rdoColumns("CompanyCode").Value)
                SCTransmissionState.NameConfig.SQLToVB(MyResult.rdoColumns("NameConfig").Value)
                SCTransmissionState.TypeConfig = MyResult.rdoColumns("TypeConfig").Value
                SCTransmissionState.CashDeskCode.SQLToVB(MyResult.rdoColumns("CashDeskCode").Value)
                SCTransmissionState.TransmissionDate.Value = MyResult.rdoColumns("TransmissionDate").Value
            End If
        End If
        MyResult.Close()

        FindSCTransmissionState = b

    End Function
    ''' <summary>
    ''' The WHERE clause filters on CashDeskCode alone, so rows for every TFunction of that cash
    ''' desk are removed, not only the one held in TransmissionState.
    ''' </summary>
    Public Function DeleteTransmissionState(ByVal TransmissionState As GTransmissionState, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String = String.Empty
        Dim b As Boolean

        b = True

        ' Unlike the update methods, the transaction is opened before the statement is built. A
        ' failed BeginTransaction therefore skips the delete entirely.
        If GCommit Then b = MDB.BeginTransaction()

        If b Then
            SQLQuery = " DELETE FROM TransmissionState"
            SQLQuery = SQLQuery & " WHERE CashDeskCode= " & TransmissionState.CashDeskCode.VBtoSQL
            b = MDB.ExecuteQuery(SQLQuery)
        End If

        If b Then
            b = MDB.ExecuteQuery(SQLQuery)
        End If

        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "DeleteTransmissionState"
            GTI.Error.Info = TransmissionState.CashDeskCode.Value & " " & TransmissionState.TransmissionDate.Value
        End If

        DeleteTransmissionState = b

    End Function

    ''' <summary>
    ''' Removes the PartialTransDate row for one company and function. The transaction and error
    ''' handling follow the same pattern as DeleteTransmissionState.
    ''' </summary>
    Public Function DeletePartialTransDate(ByVal PartTransDate As GPartialTransDate, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String = String.Empty
        Dim b As Boolean

        b = True

        If GCommit Then b = MDB.BeginTransaction()

        If b Then
            SQLQuery = " DELETE FROM PartialTransDate"
            SQLQuery = SQLQuery & " WHERE CompanyCode= " & PartTransDate.CompanyCode.VBtoSQL
            SQLQuery = SQLQuery & " AND TFunction= " & CStr(PartTransDate.TFunction)
            b = MDB.ExecuteQuery(SQLQuery)
        End If

        If b Then
            b = MDB.ExecuteQuery(SQLQuery)
        End If

        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "DeletePartialTransDate"
            GTI.Error.Info = PartTransDate.TransmissionDate.Value
        End If

        DeletePartialTransDate = b

    End Function

    ''' <summary>
    ''' Removes the SCTransmissionState row keyed by CompanyCode and NameConfig. CashDeskCode
    ''' appears only in the error context, not in the filter.
    ''' </summary>
    Public Function DeleteSCTransmissionState(ByVal SCTransmissionState As GSCTransmissionState, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String = String.Empty
        Dim b As Boolean

        b = True

        If GCommit Then b = MDB.BeginTransaction()

        If b Then
            SQLQuery = " DELETE FROM SCTransmissionState"
            SQLQuery = SQLQuery & " WHERE CompanyCode= " & SCTransmissionState.CompanyCode.VBtoSQL
            SQLQuery = SQLQuery & " AND NameConfig=" & SCTransmissionState.NameConfig.VBtoSQL
            b = MDB.ExecuteQuery(SQLQuery)
        End If

        If b Then
            b = MDB.ExecuteQuery(SQLQuery)
        End If

        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "DeleteSCTransmissionState"
            GTI.Error.Info = SCTransmissionState.CompanyCode.Value & " " & SCTransmissionState.CashDeskCode.Value
        End If

        DeleteSCTransmissionState = b

    End Function
    ''' <summary>
    ''' Inserts one TransmissionState row from the three fields of the argument. An insert the
    ''' database rejects comes back as False, with the cash desk and date in GTI.Error.Info.
    ''' </summary>
    Public Function AddNewTransmissionState(ByVal TransmissionState As GTransmissionState, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True

        SQLQuery = " INSERT INTO TransmissionState (CashDeskCode,TFunction,TransmissionDate)"
        SQLQuery = SQLQuery & " VALUES (" & TransmissionState.CashDeskCode.VBtoSQL
        SQLQuery = SQLQuery & "," & CStr(TransmissionState.TFunction)
        SQLQuery = SQLQuery & "," & TransmissionState.TransmissionDate.DateTimeVBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & ")"

        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "AddNewTransmissionState"
            GTI.Error.Info = TransmissionState.CashDeskCode.Value & " " & TransmissionState.TransmissionDate.Value
        End If

        AddNewTransmissionState = b

    End Function

    ''' <summary>
    ''' Inserts one PartialTransDate row. The error context records only the transmission date, not
    ''' the company.
    ''' </summary>
    Public Function AddNewPartialTransDate(ByVal PartTransDate As GPartialTransDate, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True
        SQLQuery = " INSERT INTO PartialTransDate (CompanyCode,TFunction,TransmissionDate)"
        SQLQuery = SQLQuery & " VALUES (" & PartTransDate.CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & "," & CStr(PartTransDate.TFunction)
        SQLQuery = SQLQuery & "," & PartTransDate.TransmissionDate.DateTimeVBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & ")"

        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "AddNewPartialTransDate"
            GTI.Error.Info = PartTransDate.TransmissionDate.Value
        End If

        AddNewPartialTransDate = b

    End Function

    ''' <summary>
    ''' Inserts one SCTransmissionState row with all five columns. The column order in the INSERT
    ''' list must match the order of the appended values.
    ''' </summary>
    Public Function AddNewSCTransmissionState(ByVal SCTransmissionState As GSCTransmissionState, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True

        SQLQuery = " INSERT INTO SCTransmissionState (CompanyCode,NameConfig,"
        SQLQuery = SQLQuery & "TypeConfig,CashDeskCode,TransmissionDate)"
        SQLQuery = SQLQuery & " VALUES (" & SCTransmissionState.CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & "," & SCTransmissionState.NameConfig.VBtoSQL
        SQLQuery = SQLQuery & "," & CStr(SCTransmissionState.TypeConfig)
        SQLQuery = SQLQuery & "," & SCTransmissionState.CashDeskCode.VBtoSQL
        SQLQuery = SQLQuery & "," & SCTransmissionState.TransmissionDate.DateTimeVBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & ")"

        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "AddNewSCTransmissionState"
            GTI.Error.Info = SCTransmissionState.CompanyCode.Value & " " & SCTransmissionState.NameConfig.Value
        End If

        AddNewSCTransmissionState = b

    End Function
    ''' <summary>
    ''' Overwrites every non-key column of the AccountState row matched by CompanyCode and
    ''' InternalRef. Both dates and Rub are formatted for MDB.BaseType, so the boolean and date
    ''' literals follow the connected database type.
    ''' </summary>
    Public Function UpdateAccountState(ByVal AccountState As GAccountState, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True
        SQLQuery = "UPDATE AccountState SET"
        SQLQuery = SQLQuery & " UserCode = " & AccountState.UserCode.VBtoSQL
        SQLQuery = SQLQuery & ", CashDeskCode = " & AccountState.CashDeskCode.VBtoSQL
        SQLQuery = SQLQuery & ", CashDeskModelCode = " & AccountState.CashDeskModelCode.VBtoSQL
        SQLQuery = SQLQuery & ", PositionNumber = " & CStr(AccountState.PositionNumber)
        SQLQuery = SQLQuery & ", AccountingDate = " & AccountState.AccountingDate.DateTimeVBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & ", TCashDeskCode = " & AccountState.TCashDeskCode.VBtoSQL
        SQLQuery = SQLQuery & ", TransmissionDate = " & AccountState.TransmissionDate.DateTimeVBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & ", Rub = " & AccountState.Rub.VBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & " WHERE CompanyCode=" & AccountState.CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & " AND InternalRef=" & AccountState.InternalRef.VBtoSQL

        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "UpdateAccountState"
            ' The error context joins company, user, cash desk model, cash desk and accounting
            ' date with hyphens, so a failure can be traced to one shift.
            GTI.Error.Info = AccountState.CompanyCode.Value & "-" & AccountState.UserCode.Value & _
                        "-" & AccountState.CashDeskModelCode.Value & _
                        "-" & AccountState.CashDeskCode.Value & _
                        "-" & AccountState.AccountingDate.Value
        End If

        UpdateAccountState = b

    End Function

    ''' <summary>
    ''' Reads the AccountState row for a company and internal reference. Mapping is delegated to
    ''' InitAccountState, so the SELECT list must include every column that InitAccountState reads.
    ''' </summary>
    Public Function FindAccountState(ByVal CompanyCode As GBString, ByVal InternalRef As GBString, ByRef AccountState As GAccountState) As Boolean

        Dim MyResult As GMDBResultSet = Nothing
        Dim b As Boolean
        Dim SQLQuery As String
        Dim NbItems As Integer

        b = True

        SQLQuery = "SELECT CompanyCode,InternalRef,UserCode,CashDeskModelCode,CashDeskCode," & _
                   "PositionNumber,AccountingDate,TCashDeskCode,TransmissionDate, Rub"

        SQLQuery = SQLQuery & " FROM AccountState"

        SQLQuery = SQLQuery & " WHERE CompanyCode=" & CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & " AND InternalRef=" & InternalRef.VBtoSQL

        b = MDB.ExecuteQueryWithResult(SQLQuery, MyResult, NbItems)
        If b Then
            ' Any count other than one is reported through InitWithString with the InternalRef as
            ' context, and False is returned.
            If NbItems <> 1 Then
                GTI.Error.InitWithString("AccountState not found", EErrorLevel.EError, "GMTransmission", "FindAccountState", InternalRef.ToString)
                b = False
            Else
                InitAccountState(MyResult, AccountState)
            End If
        End If
        MyResult.Close()

        FindAccountState = b

    End Function


    ''' <summary>
    ''' Deletes the AccountState row keyed by CompanyCode and InternalRef. The other fields of the
    ''' argument are used only in the error text, which here ends with PositionNumber instead of the
    ''' date.
    ''' </summary>
    Public Function DeleteAccountState(ByVal AccountState As GAccountState, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True

        SQLQuery = " DELETE FROM AccountState"
        SQLQuery = SQLQuery & " WHERE CompanyCode=" & AccountState.CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & " AND InternalRef=" & AccountState.InternalRef.VBtoSQL

        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "DeleteAccountState"
            GTI.Error.Info = AccountState.CompanyCode.Value & "-" & AccountState.UserCode.Value & _
                        "-" & AccountState.CashDeskModelCode.Value & _
                        "-" & AccountState.CashDeskCode.Value & _
                        "-" & AccountState.PositionNumber
        End If

        DeleteAccountState = b

    End Function

    ''' <summary>
    ''' Inserts a full AccountState row. The column list and the appended values must stay in the
    ''' same order; Rub and both dates go through the BaseType-aware formatters.
    ''' </summary>
    Public Function AddNewAccountState(ByVal AccountState As GAccountState, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True
        SQLQuery = " INSERT INTO AccountState (CompanyCode,InternalRef,UserCode,CashDeskModelCode,"
        SQLQuery = SQLQuery & "CashDeskCode,PositionNumber,AccountingDate,TCashDeskCode,TransmissionDate, Rub)"
        SQLQuery = SQLQuery & " VALUES (" & AccountState.CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & "," & AccountState.InternalRef.VBtoSQL
        SQLQuery = SQLQuery & "," & AccountState.UserCode.VBtoSQL
        SQLQuery = SQLQuery & "," & AccountState.CashDeskModelCode.VBtoSQL
        SQLQuery = SQLQuery & "," & AccountState.CashDeskCode.VBtoSQL
        SQLQuery = SQLQuery & "," & CStr(AccountState.PositionNumber)
        SQLQuery = SQLQuery & "," & AccountState.AccountingDate.DateTimeVBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & "," & AccountState.TCashDeskCode.VBtoSQL
        SQLQuery = SQLQuery & "," & AccountState.TransmissionDate.DateTimeVBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & "," & AccountState.Rub.VBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & ")"

        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "AddNewAccountState"
            GTI.Error.Info = AccountState.CompanyCode.Value & "-" & AccountState.UserCode.Value & _
                        "-" & AccountState.CashDeskModelCode.Value & _
                        "-" & AccountState.CashDeskCode.Value & _
                        "-" & AccountState.AccountingDate.Value
        End If

        AddNewAccountState = b

    End Function

#Region "Found in Database : TransmissionState"
    ''' <summary>
    ''' Cursor shared by FindFirstTransmissionState and FindNextTransmissionState. Only one such
    ''' enumeration can be in progress per instance, because a new FindFirst replaces the stored
    ''' result set.
    ''' </summary>
    Private TransmissionStateResult As GMDBResultSet
    ''' <summary>
    ''' Opens an enumeration over TransmissionState rows for a cash desk and direction and loads the
    ''' first row. FindNextTransmissionState then continues from the stored result set. Callers loop
    ''' until FindNext returns False.
    ''' </summary>
    Public Function FindFirstTransmissionState(ByVal CashDeskCode As GBString, ByVal TFunction As GTransmissionModel.ETransmissionDirection, ByRef TransmissionState As GTransmissionState) As Boolean

        Dim BResult As Boolean
        Dim SQLQuery As String
        Dim NbItems As Integer

        BResult = True

        SQLQuery = "SELECT CashDeskCode,TFunction,TransmissionDate"

        SQLQuery = SQLQuery & " FROM TransmissionState "

        SQLQuery = SQLQuery & " WHERE CashDeskCode=" & CashDeskCode.VBtoSQL
        SQLQuery = SQLQuery & " AND TFunction=" & CStr(TFunction)

        BResult = MDB.ExecuteQueryWithResult(SQLQuery, TransmissionStateResult, NbItems)
        ' With no rows, the result set is closed at once and False is returned.
        ' FindNextTransmissionState must then not be called for this enumeration.
        If NbItems = 0 Then
            TransmissionStateResult.Close()
            Return False
        Else
            ' With rows, the first row is copied out and the result set stays open in
            ' TransmissionStateResult for FindNext.
            InitTransmissionState(TransmissionStateResult, TransmissionState)
            FindFirstTransmissionState = BResult
        End If

    End Function

    ''' <summary>
    ''' Advances the shared cursor and fills TransmissionState from the new row. Reaching EOF closes
    ''' the result set and returns False, ending the loop. A caller that stops before that point
    ''' leaves the set open.
    ''' </summary>
    Public Function FindNextTransmissionState(ByRef TransmissionState As GTransmissionState) As Boolean
        Dim b As Boolean

        b = True

        ' MoveNext comes before the EOF test because FindFirstTransmissionState has already
        ' consumed the first row.
        TransmissionStateResult.MoveNext()
        If TransmissionStateResult.EOF Then
            TransmissionStateResult.Close()
            b = False
        End If

        If b Then InitTransmissionState(TransmissionStateResult, TransmissionState)

        FindNextTransmissionState = b

    End Function

    ''' <summary>
    ''' Copies the current row of any result set that selected CashDeskCode, TFunction and
    ''' TransmissionDate. It is shared by the first/next pair.
    ''' </summary>
    Public Sub InitTransmissionState(ByVal MyResult As GMDBResultSet, ByRef TransmissionState As GTransmissionState)
        TransmissionState.CashDeskCode.SQLToVB(MyResult.rdoColumns("CashDeskCode").Value)
        TransmissionState.TFunction = MyResult.rdoColumns("TFunction").Value
        TransmissionState.TransmissionDate.Value = MyResult.rdoColumns("TransmissionDate").value
    End Sub

#End Region

#Region "Found in Database : SCTransmissionState"
    ''' <summary>
    ''' Cursor shared by FindFirstSCTransmissionState and FindNextSCTransmissionState, under the
    ''' same one-enumeration-at-a-time rule as TransmissionStateResult.
    ''' </summary>
    Private SCTransmissionStateResult As GMDBResultSet
    ''' <summary>
    ''' Enumerates every SCTransmissionState row of a company, with no filter on NameConfig. It
    ''' loads the first row and keeps the result set open for FindNextSCTransmissionState.
    ''' </summary>
    Public Function FindFirstSCTransmissionState(ByVal CompanyCode As GBString, ByRef SCTransmissionState As GSCTransmissionState) As Boolean

        Dim BResult As Boolean
        Dim SQLQuery As String
        Dim NbItems As Integer

        BResult = True

        SQLQuery = "SELECT CompanyCode,NameConfig,TypeConfig,CashDeskCode,TransmissionDate"

        SQLQuery = SQLQuery & " FROM SCTransmissionState"

        SQLQuery = SQLQuery & " WHERE CompanyCode=" & CompanyCode.VBtoSQL

        BResult = MDB.ExecuteQueryWithResult(SQLQuery, SCTransmissionStateResult, NbItems)
        ' Zero rows closes the set and returns False; otherwise the first row is loaded and the
        ' result of the query call is returned.
        If NbItems = 0 Then
            SCTransmissionStateResult.Close()
            Return False
        Else
            InitSCTransmissionState(SCTransmissionStateResult, SCTransmissionState)
            FindFirstSCTransmissionState = BResult
        End If

    End Function

    ''' <summary>
    ''' Moves to the next configuration row. At EOF it closes the shared set and returns False;
    ''' otherwise it fills the argument from that row.
    ''' </summary>
    Public Function FindNextSCTransmissionState(ByRef SCTransmissionState As GSCTransmissionState) As Boolean
        Dim b As Boolean

        b = True

        SCTransmissionStateResult.MoveNext()
        If SCTransmissionStateResult.EOF Then
            SCTransmissionStateResult.Close()
            b = False
        End If

        If b Then InitSCTransmissionState(SCTransmissionStateResult, SCTransmissionState)

        FindNextSCTransmissionState = b

    End Function

    ''' <summary>
    ''' Maps one SCTransmissionState row into the argument. The column names must match those
    ''' selected by the find methods.
    ''' </summary>
    Public Sub InitSCTransmissionState(ByVal MyResult As GMDBResultSet, ByRef SCTransmissionState As GSCTransmissionState)
        SCTransmissionState.CompanyCode.SQLToVB(MyResult.rdoColumns("CompanyCode").Value)
        SCTransmissionState.NameConfig.SQLToVB(MyResult.rdoColumns("NameConfig").Value)
        SCTransmissionState.TypeConfig = MyResult.rdoColumns("TypeConfig").Value
        SCTransmissionState.CashDeskCode.SQLToVB(MyResult.rdoColumns("CashDeskCode").Value)
        SCTransmissionState.TransmissionDate.Value = MyResult.rdoColumns("TransmissionDate").value
    End Sub

#End Region

#Region "Found in Database : AccountState"
    ''' <summary>
    ''' Cursor shared by FindFirstAccountState and FindNextAccountState.
    ''' </summary>
    Private AccountStateResult As GMDBResultSet
    ''' <summary>
    ''' Enumerates the AccountState rows of a company for one accounting date. It loads the first
    ''' row through InitAccountState and leaves the set open for FindNextAccountState.
    ''' </summary>
    Public Function FindFirstAccountState(ByVal CompanyCode As GBString, ByVal AccountingDate As GBDate, ByRef AccountState As GAccountState) As Boolean

        Dim BResult As Boolean
        Dim SQLQuery As String
        Dim NbItems As Integer

        BResult = True

        SQLQuery = "SELECT CompanyCode,InternalRef,UserCode,CashDeskModelCode,CashDeskCode," & _
                   "PositionNumber,AccountingDate,TCashDeskCode,TransmissionDate, Rub"

        SQLQuery = SQLQuery & " FROM AccountState"
        SQLQuery = SQLQuery & " WHERE CompanyCode=" & CompanyCode.VBtoSQL
        ' The date filter uses DateVBtoSQL, while the write methods store AccountingDate through
        ' DateTimeVBtoSQL.
        SQLQuery = SQLQuery & " AND AccountingDate=" & AccountingDate.DateVBtoSQL(MDB.BaseType)

        BResult = MDB.ExecuteQueryWithResult(SQLQuery, AccountStateResult, NbItems)
        If NbItems = 0 Then
            AccountStateResult.Close()
            Return False
        Else
            InitAccountState(AccountStateResult, AccountState)
            FindFirstAccountState = BResult
        End If

    End Function

    ''' <summary>
    ''' Continues the account-state enumeration opened by FindFirstAccountState. It closes the set
    ''' and returns False once MoveNext reaches EOF.
    ''' </summary>
    Public Function FindNextAccountState(ByRef AccountState As GAccountState) As Boolean
        Dim b As Boolean

        b = True

        AccountStateResult.MoveNext()
        If AccountStateResult.EOF Then
            AccountStateResult.Close()
            b = False
        End If

        If b Then InitAccountState(AccountStateResult, AccountState)

        FindNextAccountState = b

    End Function

    ''' <summary>
    ''' Maps all ten AccountState columns of the current row. It is used by FindAccountState, by the
    ''' first/next pair and by ScrubCashDesk, so each of those queries must select these same
    ''' columns.
    ''' </summary>
    Public Sub InitAccountState(ByVal MyResult As GMDBResultSet, ByRef AccountState As GAccountState)
        AccountState.CompanyCode.SQLToVB(MyResult.rdoColumns("CompanyCode").Value)
        AccountState.InternalRef.SQLToVB(MyResult.rdoColumns("InternalRef").Value)
        AccountState.UserCode.SQLToVB(MyResult.rdoColumns("UserCode").Value)
        AccountState.CashDeskModelCode.SQLToVB(MyResult.rdoColumns("CashDeskModelCode").Value)
        AccountState.CashDeskCode.SQLToVB(MyResult.rdoColumns("CashDeskCode").Value)
        AccountState.PositionNumber = MyResult.rdoColumns("PositionNumber").Value
        AccountState.AccountingDate.Value = MyResult.rdoColumns("AccountingDate").value
        AccountState.TCashDeskCode.SQLToVB(MyResult.rdoColumns("TCashDeskCode").Value)
        AccountState.TransmissionDate.Value = MyResult.rdoColumns("TransmissionDate").value
        AccountState.Rub.Value = MyResult.rdoColumns("Rub").Value
    End Sub

#End Region

    Private TransmissionConfigResult As GMDBResultSet

    ''' <summary>
    ''' Overwrites path, modem user, password, current method and the FTP flag of the
    ''' TransmissionConfig row for one company and cash desk. Current is written as its enum number,
    ''' and UseFTP is formatted for MDB.BaseType.
    ''' </summary>
    Public Function UpdateTransmissionConfig(ByVal TransmissionConfig As GTransmissionConfig, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True

        SQLQuery = "UPDATE TransmissionConfig SET NetworkPath=" & TransmissionConfig.NetworkPath.VBtoSQL
        SQLQuery = SQLQuery & ", UserModem=" & TransmissionConfig.UserModem.VBtoSQL
        SQLQuery = SQLQuery & ", Password=" & TransmissionConfig.Password.VBtoSQL
        SQLQuery = SQLQuery & ", Current=" & CStr(TransmissionConfig.Current)
        SQLQuery = SQLQuery & ", UseFtp=" & TransmissionConfig.UseFTP.VBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & " WHERE CompanyCode=" & TransmissionConfig.CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & " AND CashDeskCode=" & TransmissionConfig.CashDeskCode.VBtoSQL

        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)

        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "UpdateTransmissionConfig"
            GTI.Error.Info = TransmissionConfig.CompanyCode.Value & " " & TransmissionConfig.CashDeskCode.Value
        End If

        UpdateTransmissionConfig = b

    End Function

    ''' <summary>
    ''' Builds the effective transmission settings for a cash desk by merging the stored
    ''' TransmissionConfig row with the NetworkPath of the cash desk record. It returns True when
    ''' either source yields a configuration. FoundInTransmissionConfig tells the caller whether a
    ''' stored row existed, which decides between update and insert.
    ''' </summary>
    Public Function FindTransmissionConfig(ByVal CompanyCode As GBString, ByVal CashDeskCode As GBString, ByRef TransmissionConfig As GTransmissionConfig) As Boolean

        Dim MyResult As GMDBResultSet = Nothing
        Dim SQLQuery As String
        Dim NbItems As Integer

        SQLQuery = "SELECT CompanyCode,CashDeskCode,NetworkPath,UserModem,password ,Current, UseFtp"
        SQLQuery = SQLQuery & " FROM TransmissionConfig"
        SQLQuery = SQLQuery & " WHERE CompanyCode=" & CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & " AND CashDeskCode=" & CashDeskCode.VBtoSQL
        ' A failed query returns False at once. FoundInTransmissionConfig is not reset on this
        ' path, and no error is recorded here.
        If Not MDB.ExecuteQueryWithResult(SQLQuery, MyResult, NbItems) Then
            Return False
        End If

        Dim Found As Boolean = False
        ' Reset before the lookup so that a True left over from an earlier use of the same object
        ' cannot survive.
        TransmissionConfig.FoundInTransmissionConfig = False

        ' Any positive count is accepted, and only the current (first) row is read when several
        ' exist.
        If NbItems > 0 Then
            ' Il y a une config dans transmissionconfig
            Found = True
            TransmissionConfig.FoundInTransmissionConfig = True
            TransmissionConfig.CompanyCode.SQLToVB(MyResult.rdoColumns("CompanyCode").Value)
            TransmissionConfig.CashDeskCode.SQLToVB(MyResult.rdoColumns("CashDeskCode").Value)

            TransmissionConfig.NetworkPath.SQLToVB(MyResult.rdoColumns("NetworkPath").Value)
            TransmissionConfig.UserModem.SQLToVB(MyResult.rdoColumns("UserModem").Value)
            TransmissionConfig.Password.SQLToVB(MyResult.rdoColumns("password").Value)
            TransmissionConfig.Current = MyResult.rdoColumns("Current").Value
            TransmissionConfig.UseFTP.Value = MyResult.rdoColumns("UseFtp").Value
        End If
        If Not (MyResult Is Nothing) Then MyResult.Close()

        ' The cash desk record supplies a default network path. Only a non-empty path counts as
        ' configured.
        Dim GC As GData.GCashDesk = GData.GDataProxy.GetCashDesk(CompanyCode, CashDeskCode)

        If Not GC Is Nothing AndAlso Not String.IsNullOrEmpty(GC.NetworkPath.Value) Then
            ' la caisse est configurée
            If Not TransmissionConfig.FoundInTransmissionConfig OrElse TransmissionConfig.Current = GDeclaration.ECurrentTransmission.ECTNone Then
                ' mais n'a pas de config transmission : on met défaut réseau
                ' OU pas de transmission en cours : on met à jour config réseau au cas où il y aurait un chgt d'adresse
                Found = True ' normalement déjà positionné

                TransmissionConfig.NetworkPath.Value = GC.NetworkPath.Value
                TransmissionConfig.CompanyCode.Value = CompanyCode.Value
                TransmissionConfig.CashDeskCode.Value = CashDeskCode.Value
                TransmissionConfig.UserModem.Value = ""
                TransmissionConfig.Password.Value = ""
                TransmissionConfig.Current = GDeclaration.ECurrentTransmission.ECTNetwork
                TransmissionConfig.UseFTP.Value = False
            Else
                ' Le défaut réseau ne modifie la config que si c'est déjà la transmission en cours
                ' Si ftp, on a déjà transmis par ftp, donc ne pas modifier l'adresse
                If TransmissionConfig.Current = GDeclaration.ECurrentTransmission.ECTNetwork And Not TransmissionConfig.UseFTP.Value Then
                    TransmissionConfig.NetworkPath.Value = GC.NetworkPath.Value
                End If
            End If
        End If

        ' Found stays False only when there is no stored row and the cash desk has no usable
        ' network path. That case records the EFindTransmissionConfig error.
        If Not Found Then
            GTI.Error.Init(MMessage, 1, ELabel.EFindTransmissionConfig, EErrorLevel.EError, "GMTransmission",
            "FindTransmissionConfig", "")

        End If

        FindTransmissionConfig = Found

    End Function

    ''' <summary>
    ''' Removes every TransmissionConfig row of a company. The comparison comes from VBtoSQLEgal,
    ''' and the GCommit handling is the same as in the other deletes.
    ''' </summary>
    Public Function DeleteAllTransmissionConfig(ByVal CompanyCode As GBString, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String = String.Empty
        Dim b As Boolean

        b = True

        If GCommit Then b = MDB.BeginTransaction()

        If b Then
            SQLQuery = " DELETE FROM TransmissionConfig WHERE CompanyCode " & CompanyCode.VBtoSQLEgal
            b = MDB.ExecuteQuery(SQLQuery)
        End If

        If b Then
            b = MDB.ExecuteQuery(SQLQuery)
        End If

        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "DeleteAllTransmissionConfig"
            GTI.Error.Info = CompanyCode.Value
        End If
        Return b
    End Function

    ''' <summary>
    ''' Deletes the TransmissionConfig row keyed by CompanyCode and CashDeskCode, with the same
    ''' transaction and error pattern as the other deletes.
    ''' </summary>
    Public Function DeleteTransmissionConfig(ByVal TransmissionConfig As GTransmissionConfig, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String = String.Empty
        Dim b As Boolean

        b = True

        If GCommit Then b = MDB.BeginTransaction()

        If b Then
            SQLQuery = " DELETE FROM TransmissionConfig"
            SQLQuery = SQLQuery & " WHERE CompanyCode= " & TransmissionConfig.CompanyCode.VBtoSQL
            SQLQuery = SQLQuery & " AND CashDeskCode= " & TransmissionConfig.CashDeskCode.VBtoSQL
            b = MDB.ExecuteQuery(SQLQuery)
        End If

        If b Then
            b = MDB.ExecuteQuery(SQLQuery)
        End If

        If GCommit Then MDB.EndTransaction(b)
        If Not b Then
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "DeleteTransmissionConfig"
            GTI.Error.Info = TransmissionConfig.CompanyCode.Value & " " & TransmissionConfig.CashDeskCode.Value
        End If

        DeleteTransmissionConfig = b

    End Function

    ''' <summary>
    ''' Inserts a TransmissionConfig row with all seven columns. The column list must match the
    ''' order of the appended values.
    ''' </summary>
    Public Function AddNewTransmissionConfig(ByVal TransmissionConfig As GTransmissionConfig, ByVal GCommit As Boolean) As Boolean
        Dim SQLQuery As String
        Dim b As Boolean

        b = True

        SQLQuery = " INSERT INTO TransmissionConfig (CompanyCode,CashDeskCode,NetworkPath,"
        SQLQuery = SQLQuery & "UserModem,Password,Current, UseFtp)"
        SQLQuery = SQLQuery & " VALUES (" & TransmissionConfig.CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & "," & TransmissionConfig.CashDeskCode.VBtoSQL
        SQLQuery = SQLQuery & "," & TransmissionConfig.NetworkPath.VBtoSQL
        SQLQuery = SQLQuery & "," & TransmissionConfig.UserModem.VBtoSQL
        SQLQuery = SQLQuery & "," & TransmissionConfig.Password.VBtoSQL
        SQLQuery = SQLQuery & "," & CStr(TransmissionConfig.Current)
        SQLQuery = SQLQuery & "," & TransmissionConfig.UseFTP.VBtoSQL(MDB.BaseType)
        SQLQuery = SQLQuery & ")"

        If GCommit Then b = MDB.BeginTransaction()
        If b Then b = MDB.ExecuteQuery(SQLQuery)
        If GCommit Then MDB.EndTransaction(b)

        If b Then
            ' On success the object is marked as stored, so a later save can treat it as an
            ' existing row rather than insert it again.
            TransmissionConfig.FoundInTransmissionConfig = True
        Else
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "AddNewTransmissionConfig"
            GTI.Error.Info = TransmissionConfig.CompanyCode.Value & " " & TransmissionConfig.CashDeskCode.Value
        End If

        AddNewTransmissionConfig = b

    End Function

    ''' <summary>
    ''' Sends a set of shifts (cash states) either by copying each file over the network or by
    ''' packing them into one .g7data archive, and records the outcome in each shift's Taken status
    ''' bit and in AccountState. A null TC, or one whose Current is not mail, decides the route. The
    ''' supervision files are always written afterwards, whatever the outcome.
    ''' </summary>
    Public Function CopyCashState(ByVal TC As GTransmissionConfig, ByVal SCashStates As GSale.GCollectionGSCashState, _
        ByVal CashDeskCode As GBString, ByVal bBatch As Boolean) As Boolean
        Dim b As Boolean = True
        ' Mail is True only for a non-null TC whose Current is ECTMail. A null TC goes to the
        ' archive branch without mailing.
        Dim Mail As Boolean = (Not (TC Is Nothing) AndAlso TC.Current = GDeclaration.ECurrentTransmission.ECTMail)

        If Not (TC Is Nothing) And Not Mail Then
            ' Transmission reseau
            b = CopyCashStatesNetwork(SCashStates)
        Else
            ' The company code in the archive name comes from the first item of the collection.
            ' The name is company, cash desk, the word CashState and a yyyyMMddHHmmss timestamp,
            ' joined by hyphens.
            Dim SCS As GSale.GSCashState = SCashStates(1)
            Dim ZipFileName As String = SCS.CompanyCode.Value & "-" & CashDeskCode.Value & "-CashState-" & Now.ToString("yyyyMMddHHmmss")
            Dim sc As GSale.GSCashState

            ' The Taken bit is cleared in storage for every shift before packing. It is then set
            ' again below only for what was sent, or restored after a failure.
            For Each sc In SCashStates
                UpdateStatusCashState(sc, False)
            Next
            If Mail Then
                Dim ZipPath As String
                ' The mail archive is built in the temp directory, sent to the GPath location, and
                ' then deleted. A failure to delete is ignored so it cannot change b.
                ZipPath = IO.Path.Combine(GB.FSystem.GetTempDir(), ZipFileName & ".g7data")
                b = GSL.ZIPCashState(SCashStates, ZipPath, False, bBatch)
                If b Then b = GGlobal.GTI.TransNet.SendFile(GDeclaration.EPathType.EPTGPath, ZipPath, "", GTransNet.ECheckCopy.ECheckCopySize, False)
                Try
                    IO.File.Delete(ZipPath)
                Catch ex As Exception

                End Try
            Else
                ' Without mail, the archive is written under GB.Drive, and the third ZIPCashState
                ' argument is the negation of bBatch.
                Dim ZipPath As String = GB.Drive & ZipFileName & ".g7data"
                b = GSL.ZIPCashState(SCashStates, ZipPath, Not bBatch, bBatch)
            End If

            ' Success marks every shift as Taken and stamps its AccountState row with the
            ' transmission time.
            If b Then
                For Each sc In SCashStates
                    UpdateStatusCashState(sc, True)
                    UpdateAccountState(sc)
                Next
            Else
                For Each sc In SCashStates
                    ' sc.Status is the collection item's own value, which UpdateStatusCashState
                    ' never assigns. Only shifts that already had the Taken bit get it back after
                    ' a failed send.
                    If (sc.Status And GSale.GDeclaration.ECashStateStatus.ECSSTaken) = GSale.GDeclaration.ECashStateStatus.ECSSTaken Then
                        UpdateStatusCashState(sc, True)
                    End If
                Next
            End If

        End If


        ' Runs for both routes and whatever the result, so supervision files are written even when
        ' the send failed.
        DoSupervision(SCashStates, CashDeskCode)
        Return b
    End Function

    ''' <summary>
    ''' Writes one small key/value file per shift under GB.GPath\Supervision, named after the
    ''' shift's InternalRef. It holds the shift's identity, status and turnover, plus the codes of
    ''' this cash desk and its master for the receive direction. Nothing is returned, so write
    ''' failures are not reported to the caller.
    ''' </summary>
    Private Sub DoSupervision(ByVal SCashStates As GSale.GCollectionGSCashState, ByVal CashDeskCode As GBString)
        ' Remplir repertoire supervision : GPath, repertoire Supervision
        ' faire avec GConfig un petit fichier par shift
        ' partie Trans,Sender=central émetteur
        ' partie Trans,Receiver = caisse vers qui est expédié le shift
        ' partie General, Turnover = TurnOver.
        Dim rep As String
        Dim GCas As New GData.GCashDesk
        Dim GCadest As New GData.GCashDesk
        Dim b As Boolean
        Dim filename As String
        Dim con As New GConfig
        Dim TurnOver As Double
        Dim Dummy As Double

        ' MakePath must succeed before anything else runs. If it fails, or the cash desk or its
        ' master is not found, no file is written.
        rep = GB.GPath & "\Supervision\"
        b = GB.MakePath(rep, False)
        ' netwokpath du central
        If b Then b = GD.FindCashDesk(SCashStates(1).CompanyCode, CashDeskCode, GCas)
        If b Then b = GCas.FindMaster(GCadest, GData.GDeclaration.ETransmissionDirection.EReceive)

        ' The master is looked up in the EReceive direction; its code is written as Receiver and
        ' this cash desk's code as Sender.
        If b Then
            Dim sc As GSale.GSCashState
            For Each sc In SCashStates
                ' Each shift is connected through GSL before its file is written. A shift that
                ' fails to connect is skipped, and the loop goes on with the next.
                b = GSL.ConnectSCashState(sc, sc.AccountingDate)
                If b Then
                    ' The file name is taken from the connected GSL.SCashState, not from sc, so it
                    ' reflects the stored record.
                    filename = GSL.SCashState.InternalRef.Value & ".txt"
                    con.Init(rep & "\" & filename)
                    b = con.WriteString("General", "User", GSL.SCashState.UserCode.Value)
                    b = b And con.WriteString("General", "CashDesk", GSL.SCashState.CashDeskCode.Value)
                    b = b And con.WriteString("General", "CashDeskModel", GSL.SCashState.CashDeskModelCode.Value)
                    b = b And con.WriteLong("General", "PositionNumber", GSL.SCashState.PositionNumber)
                    b = b And con.WriteDate("General", "CreationDate", GSL.SCashState.CreationDate.Value)
                    b = b And con.WriteDate("General", "AccountingDate", GSL.SCashState.AccountingDate.Value)
                    b = b And con.WriteString("General", "Status", CStr(GSL.SCashState.Status))
                    ' Only the first turnover output is written; the second output fills Dummy and
                    ' is discarded.
                    GSL.CalculateTurnOver(GD.MainCurrency, GD.SecondCurrency, TurnOver, Dummy, False)
                    b = b And con.WriteDouble("General", "Turnover", TurnOver)

                    b = b And con.WriteString("Trans", "Sender", GCas.Code.Value)
                    b = b And con.WriteString("Trans", "Receiver", GCadest.Code.Value)

                End If
            Next
            ' The last connected shift is released once, after the loop, rather than after each
            ' file.
            GSL.DisconnectSCashState()

        End If


    End Sub

    ''' <summary>
    ''' Copies each shift file to the same relative location under the remote GPath, skipping files
    ''' already present and valid there. Each shift is marked Taken and stamped in AccountState as
    ''' soon as its copy succeeds. It stops at the first failure, and shifts handled before that
    ''' keep their sent state.
    ''' </summary>
    Private Function CopyCashStatesNetwork(ByRef SCashStates As GSale.GCollectionGSCashState) As Boolean
        Dim sc As GSale.GSCashState
        Dim RemoteFileName As String
        Dim RemoteComp As String = String.Empty
        Dim RemoteCash As String = String.Empty


        ' Releases the shift held through GSL before the files are copied.
        GSL.DisconnectSCashState()

        ' Copie des shifts de cette caisse
        For Each sc In SCashStates
            ' The local GB.GPath prefix and the separator after it are stripped off. Example: with
            ' GPath "C:\G" (4 characters), "C:\G\DB\A\x.mdb" becomes "DB\A\x.mdb", taken from
            ' position 6.
            RemoteFileName = Mid(sc.GetFileName, Len(GB.GPath) + 2)

            ' AnalyzePath extracts the company part of the relative path. IsDestinationOK is
            ' checked per file against that company.
            GB.AnalyzePath(RemoteFileName, RemoteComp, RemoteCash)
            If Not GTI.TransNet.IsDestinationOK(GDeclaration.EPathType.EPTGPath, "", RemoteComp) Then
                Return False
            End If

            ' An existing valid remote copy is not overwritten; the shift is still marked Taken
            ' below, as if it had just been sent.
            Dim AlreadyExists As Boolean = CheckRemoteCashStateAlreadyExist(RemoteFileName)
            If Not AlreadyExists AndAlso Not GTI.TransNet.SendFile(GDeclaration.EPathType.EPTGPath, sc.GetFileName, RemoteFileName, GTransNet.ECheckCopy.ECheckCopySize, False) Then
                Return False
            End If

            ' If the Taken bit cannot be stored, a file that this call just sent is removed from
            ' the remote side. Remote presence and local status therefore stay in step. A copy
            ' that was already there is left alone.
            If Not UpdateStatusCashState(sc, True) Then
                If Not AlreadyExists Then GTI.TransNet.DeleteFile(GDeclaration.EPathType.EPTGPath, RemoteFileName)
                Return False
            End If
            UpdateAccountState(sc)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Decides whether a remote shift file can be left as it is. It returns True when the remote
    ''' file cannot be fetched or opens as a database, so no resend happens. It returns False when
    ''' the file is absent, empty or unreadable, so the shift is sent again. The file is fetched
    ''' into a fixed temp file name for the check.
    ''' </summary>
    Private Function CheckRemoteCashStateAlreadyExist(ByVal RemoteFile As String) As Boolean
        Dim GDA As New GMDBDAO
        Dim p As String = GB.FSystem.GetTempDir() & "\test.mdb"
        If Not GTI.TransNet.IsFileExist(GDeclaration.EPathType.EPTGPath, RemoteFile) Then
            Return False
        End If
        ' If the existing remote file cannot be downloaded, True is returned. The shift is then
        ' skipped rather than risking an overwrite.
        If Not GTI.TransNet.ReceiveFile(GDeclaration.EPathType.EPTGPath, p, RemoteFile, GTransNet.ECheckCopy.ECheckCopyNone) Then
            GTI.Error.InitWithString("File already exists in destination. Reception failed. Skip sending shift.", EErrorLevel.EError, Me.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, RemoteFile)
            CheckRemoteCashStateAlreadyExist = True
        Else
            ' From here on, any runtime error jumps to L1 and the function ends with its default
            ' False. That means the shift is resent.
            On Error GoTo L1
            ' A zero-length download is treated as no file at all, so the shift is resent.
            If FileLen(p) = 0 Then
                Return False
            End If

            ' Opening the download with GMDBDAO is the validity test. A file that opens counts as
            ' a good copy.
            If GDA.Init(p) Then
                GTI.Error.InitWithString("File already exists in destination. File seems valid. Skip sending shift.", EErrorLevel.EError, Me.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, RemoteFile)
                CheckRemoteCashStateAlreadyExist = True
            Else
                GTI.Error.InitWithString("File already exists in destination. File is invalid.  Resending shift.", EErrorLevel.EError, Me.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, RemoteFile)
                CheckRemoteCashStateAlreadyExist = False
            End If
            ' Deleting the temp copy is best effort. Errors are ignored and then normal error
            ' handling is restored.
            On Error Resume Next
            Kill(p)
            On Error GoTo 0
        End If
L1:
    End Function


    ''' <summary>
    ''' Sets or clears the ECSSTaken bit on the stored record of one shift, found by its six key
    ''' fields. It returns True only when both the load and the Update succeed; otherwise it returns
    ''' the default False.
    ''' </summary>
    Private Function UpdateStatusCashState(ByVal SCS As GSale.GSCashState, ByVal transmit As Boolean) As Boolean
        If GSL.GetSCashState(SCS.CompanyCode, SCS.AccountingDate, SCS.UserCode, SCS.CashDeskModelCode, SCS.CashDeskCode, SCS.PositionNumber) Then
            ' Only the local copy of the reference is cleared. From here on the work goes through
            ' GSL.SCashState, and the caller's object is not modified.
            SCS = Nothing
            If transmit Then
                ' Or sets just the Taken bit, and And Not clears just that bit. Example: for a
                ' status that has Taken plus another flag, clearing leaves the other flag intact.
                GSL.SCashState.Status = GSL.SCashState.Status Or GSale.GDeclaration.ECashStateStatus.ECSSTaken
            Else
                GSL.SCashState.Status = GSL.SCashState.Status And Not GSale.GDeclaration.ECashStateStatus.ECSSTaken
            End If

            ' The disconnect happens only after a successful Update, so a failed update leaves the
            ' shift connected through GSL.
            If GSL.SCashState.Update(True) Then
                GSL.DisconnectSCashState()
                UpdateStatusCashState = True
            End If
        End If

    End Function
    ''' <summary>
    ''' Records a shift's transmission in AccountState. An existing row keyed by company and
    ''' InternalRef gets its transmission fields stamped; otherwise a new row is built from the
    ''' shift's fields and added. The outcome of Update and AddNew is not returned.
    ''' </summary>
    Private Sub UpdateAccountState(ByVal SCashState As GSale.GSCashState)
        Dim AccountState As New GAccountState


        ' FindAccountState fills AccountState on success. A miss leaves the fresh object to be
        ' filled below, but also records an error in GTI.Error.
        If FindAccountState(SCashState.CompanyCode, SCashState.InternalRef, AccountState) Then
            AccountState.TCashDeskCode.Value = "Vide"
            AccountState.TransmissionDate.Value = Now
            AccountState.Update(True)
        Else
            ' The new row takes its key and identity fields from the shift. Rub is not assigned,
            ' so it keeps the GAccountState default.
            AccountState.CompanyCode.Value = SCashState.CompanyCode.Value
            AccountState.InternalRef.Value = SCashState.InternalRef.Value
            AccountState.UserCode.Value = SCashState.UserCode.Value
            AccountState.CashDeskModelCode.Value = SCashState.CashDeskModelCode.Value
            AccountState.CashDeskCode.Value = SCashState.CashDeskCode.Value
            AccountState.PositionNumber = SCashState.PositionNumber
            AccountState.AccountingDate.Value = SCashState.AccountingDate.Value
            AccountState.TCashDeskCode.Value = "Vide"
            AccountState.TransmissionDate.Value = Now
            AccountState.AddNew(True)
        End If


    End Sub


    ''' <summary>
    ''' Lists the cash desks whose Transmission row names the given cash desk as master for the ETag
    ''' direction, in code order. Each entry carries its current transmission method, or ECTNone
    ''' when it has no TransmissionConfig. Entries are appended to the caller's collection.
    ''' </summary>
    Public Function GetGDCashDesks(ByVal CompanyCode As GBString, ByVal CashDeskCode As GBString, ByVal CashDeskLists As GCollectionGCashDeskList) As Boolean

        ' Owner is a GDataCashDesk, temporary the Clerk
        Dim SQLQuery As String
        Dim MyResult As GMDBResultSet = Nothing
        Dim NbItem As Integer
        Dim TC As New GTransmissionConfig

        SQLQuery = "SELECT CashDesk.Code,CashDesk.Label"

        SQLQuery = SQLQuery & " FROM CashDesk,Transmission"

        SQLQuery = SQLQuery & " WHERE Transmission.CompanyCode=CashDesk.CompanyCode"

        SQLQuery = SQLQuery & " AND Transmission.Code=CashDesk.Code"

        SQLQuery = SQLQuery & " AND Transmission.Master_CompanyCode=" & CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & " AND Transmission.Master_Code=" & CashDeskCode.VBtoSQL
        SQLQuery = SQLQuery & " AND Transmission.TFunction=" & CStr(GData.GDataModel.ETransmissionDirection.ETag)

        SQLQuery = SQLQuery & " ORDER BY CashDesk.Code"
        ' This query goes through GData.GDataProxy rather than MDB, because CashDesk and
        ' Transmission are read from that data source.
        If GData.GDataProxy.ExecuteQueryWithResult(SQLQuery, MyResult, NbItem) Then
            If NbItem <> 0 Then
                Dim CptCashDesk As Short
                ' The loop trusts NbItem to match the rows returned, advancing the cursor once per
                ' entry. Code and label are trimmed to drop padding from fixed-width columns.
                For CptCashDesk = 1 To NbItem
                    Dim GCDL As New GCashDeskList
                    GCDL.CashDeskCode.Value = Trim(MyResult.rdoColumns("Code").Value)
                    GCDL.CashDeskLabel.Value = Trim(MyResult.rdoColumns("Label").Value)

                    ' A cash desk without its own configuration is still listed, with ECTNone as
                    ' its method.
                    If GTransmissionConfig.FindByCashDeskCode(CompanyCode, GCDL.CashDeskCode, TC) Then
                        GCDL.TMethod = TC.Current
                    Else
                        GCDL.TMethod = GDeclaration.ECurrentTransmission.ECTNone
                    End If
                    CashDeskLists.Add(GCDL)

                    MyResult.MoveNext()
                Next
            End If
        Else
            GTI.Error.Init(MMessage, 1, ELabel.EGetGDCashDesks, EErrorLevel.EError, "GMTransmission", "GetGDCashDesks")
        End If
        If Not (MyResult Is Nothing) Then MyResult.Close()

        ' The result depends on the collection's total count. Entries already in CashDeskLists
        ' before the call also make it True, and an empty result gives False even when the query
        ' succeeded.
        If CashDeskLists.Count = 0 Then
            GetGDCashDesks = False
        Else
            GetGDCashDesks = True
        End If

    End Function

    ''' <summary>
    ''' Lists every other cash desk of the company, and keeps only those that have a
    ''' TransmissionConfig. Each kept entry carries its current method and a null transmission date.
    ''' </summary>
    Public Function GetAllConfiguredCashDesks(ByVal CompanyCode As GBString, ByVal CashDeskCode As GBString, ByVal CashDeskLists As GCollectionGCashDeskList) As Boolean

        ' Owner is a GDataCashDesk, temporary the Clerk
        Dim SQLQuery As String
        Dim MyResult As GMDBResultSet = Nothing
        Dim NbItem As Integer
        Dim TC As New GTransmissionConfig

        SQLQuery = "SELECT Code,Label"

        SQLQuery = SQLQuery & " FROM CashDesk"

        SQLQuery = SQLQuery & " WHERE CompanyCode = " & CompanyCode.VBtoSQL
        ' The calling cash desk itself is excluded from the list.
        SQLQuery = SQLQuery & " AND Code <> " & CashDeskCode.VBtoSQL

        SQLQuery = SQLQuery & " ORDER BY CashDesk.Code"
        If GData.GDataProxy.ExecuteQueryWithResult(SQLQuery, MyResult, NbItem) Then
            If NbItem <> 0 Then
                Dim CptCashDesk As Short
                For CptCashDesk = 1 To NbItem
                    Dim GCDL As New GCashDeskList
                    GCDL.CashDeskCode.Value = Trim(MyResult.rdoColumns("Code").Value)
                    GCDL.CashDeskLabel.Value = Trim(MyResult.rdoColumns("Label").Value)

                    ' The date is set to null before the filter, so kept entries never carry a
                    ' value left over from elsewhere.
                    GCDL.TransmissionDate.SetDateTimeNull()
                    ' Unlike GetGDCashDesks, cash desks with no configuration are skipped
                    ' entirely.
                    If GTransmissionConfig.FindByCashDeskCode(CompanyCode, GCDL.CashDeskCode, TC) Then
                        GCDL.TMethod = TC.Current
                        CashDeskLists.Add(GCDL)
                    End If

                    MyResult.MoveNext()
                Next
            End If
        Else
            GTI.Error.Init(MMessage, 1, ELabel.EGetAllConfiguredCashDesks, EErrorLevel.EError, "GMTransmission", "GetAllConfiguredCashDesks")
        End If
        If Not (MyResult Is Nothing) Then MyResult.Close()

        If CashDeskLists.Count = 0 Then
            GetAllConfiguredCashDesks = False
        Else
            GetAllConfiguredCashDesks = True
        End If

    End Function


    ''' <summary>
    ''' For every not-yet-scrubbed AccountState row of the company that belongs to another cash
    ''' desk, it deletes the shift's .mdb file and then sets Rub to True on the row. It returns
    ''' False on the first failure. Rows handled before that failure keep their deletion and flag.
    ''' </summary>
    Public Function ScrubCashDesk(ByVal CompanyCode As GBString, ByVal CashDeskCode As GBString) As Boolean
        Dim SQLQuery As String
        Dim mres As GMDBResultSet = Nothing
        Dim Called As Boolean
        Dim collAS As New Collection
        Dim AS1 As GAccountState
        Dim Path As String
        Dim FileName As String
        Dim FullFileName As String
        Dim OK As Boolean

        ScrubCashDesk = True
        SQLQuery = "SELECT CompanyCode,InternalRef,UserCode,CashDeskModelCode,CashDeskCode," & _
                   "PositionNumber,AccountingDate,TCashDeskCode,TransmissionDate, Rub"
        SQLQuery = SQLQuery & " FROM AccountState"
        SQLQuery = SQLQuery & " WHERE CompanyCode=" & CompanyCode.VBtoSQL
        SQLQuery = SQLQuery & " AND CashDeskCode <>" & CashDeskCode.VBtoSQL
        ' Rub is compared with a literal False, while other statements format Rub through VBtoSQL.
        SQLQuery = SQLQuery & " AND Rub = False"
        ' The row count is not needed; the loop below reads until EOF.
        Called = MDB.ExecuteQueryWithResult(SQLQuery, mres, 0)
        If Not Called Then
            ScrubCashDesk = False
            GTI.Error.Class = "GMTransmission"
            GTI.Error.Method = "ScrubCashDesk"
            GTI.Error.Info = SQLQuery
            Exit Function
        End If
        ' All rows are read into memory and the result set is closed before any file or row is
        ' changed. The updates below then run while no cursor is open on AccountState.
        Do While Not mres.EOF
            AS1 = New GAccountState
            InitAccountState(mres, AS1)
            collAS.Add(AS1)
            mres.MoveNext()
        Loop
        mres.Close()
        For Each AS1 In collAS
            Path = GB.GPath & "\DB\" & CompanyCode.Value & "\" & AS1.AccountingDate.DateFormatStringRevDB
            ' Example: company A, user U1, model M, cash desk D and position 3 give
            ' GB.GPath\DB\A\<accounting date folder>\A-U1-M-D-3.mdb. The folder name comes from
            ' DateFormatStringRevDB.
            FileName = CompanyCode.Value & "-" & AS1.UserCode.Value & "-" & AS1.CashDeskModelCode.Value & "-" & AS1.CashDeskCode.Value & "-" & AS1.PositionNumber & ".mdb"
            FullFileName = Path & "\" & FileName
            On Error Resume Next
            Kill(FullFileName)
            ' Error 53 is accepted, so a shift whose file is already gone is still flagged as
            ' scrubbed.
            OK = (Err.Number = 0 Or Err.Number = 53) ' 53 = fichier déjà supprimé ou inexistant
            ' Any other deletion error records EScrubKillError with the error text and the full
            ' path. It then restores normal error handling and stops the loop.
            If Not OK Then
                ScrubCashDesk = False
                GTI.Error.Init(MMessage, 1, ELabel.EScrubKillError, EErrorLevel.EError, "GMTransmission", "ScrubCashState",
                               Err.Description & ":" & Err.Number & " <" & FullFileName & ">")
                On Error GoTo 0
                Exit For
            End If
            On Error GoTo 0
            ' The flag is set only after the file is gone, and each row is updated in its own
            ' transaction. A failed update stops the loop and leaves the remaining rows unflagged.
            AS1.Rub.Value = True
            Called = UpdateAccountState(AS1, True)
            If Not Called Then
                ScrubCashDesk = False
                Exit For
            End If
        Next
    End Function


End Class
