' Brings up the transmission module and exposes its database, export, import and log operations.
' Init starts GBasic, GData and optionally GSale, picks a per-season GTransmission.ini, and opens
' the message file and the transmission database. When the season DSN will not open, Init creates
' a season copy of the Access database, registers it and tries again. Most other public functions
' hand straight on to MDB, MTransmission, MCopyGD and the accounting and invoicing partial export
' and import helpers, which Class_Initialize creates when New runs. CopyDataForPartialTrans and
' CopyDataFromPartialTrans move rows between databases as one INSERT per row, formatted by DAO
' field type, and CreateTableInTranfertDB builds a missing target table from an encrypted script.
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports GBasic
Imports GDeclaration
Imports GTransmissionModel
Imports GSale
Imports GAccount
Imports GData

Public Class GGTransmission
    ''' <summary>
    ''' [Error] is taken from GBasic during Init. CreateTableInTranfertDB fills it when a script
    ''' statement throws, so that method expects Init to have run first.
    ''' </summary>
    Public [Error] As GError

    ''' <summary>
    ''' Set by Init from the configured GTransmission value with the active season code appended,
    ''' and reused by ConnectDB to reopen the same data source.
    ''' </summary>
    Public DSN As String
    Public ConfigMail As GConfigMail
    Public Positions As Collection
    Public TransNet As GTransNet
    ''' <summary>
    ''' Holds the last string read from the Database section: Init reads the Message entry into it,
    ''' then overwrites it with the GTransmission entry.
    ''' </summary>
    Private PathFile As String
    ''' <summary>
    ''' Both log files stay Nothing until InitLogFile runs, and every logging member checks for
    ''' Nothing, so logging before that call does nothing.
    ''' </summary>
    Private LogFileComplete As GBasic.GLogFile
    Private LogFileLast As GBasic.GLogFile

    ''' <summary>
    ''' Reports the driver type of the current connection, or DriverNULL once DisconnectDB has
    ''' released MDB.
    ''' </summary>
    Public ReadOnly Property BaseType() As GBasic.GDeclaration.EDBDriverType
        Get
            If MDB IsNot Nothing Then
                BaseType = MDB.BaseType
            Else
                BaseType = GBasic.GDeclaration.EDBDriverType.DriverNULL
            End If
        End Get
    End Property

    Public Function InitGA(ByRef p_companyCode As GBString) As Boolean
        InitGA = GAccountGAGlobal_definst.GA.Init(p_companyCode)
    End Function

    Public Function InitGI(ByRef p_companyCode As GBString) As Boolean
        InitGI = GInvoicingGIGlobal_definst.GI.Init(p_companyCode)
    End Function

    ''' <summary>
    ''' Builds the work folder path under GPath with no trailing separator.
    ''' </summary>
    Public Function GetLocalWorkTrans() As String
        GetLocalWorkTrans = GBasicGBGlobal_definst.GB.GPath & "\" & "Worktrans"
    End Function


    ''' <summary>
    ''' The parameterless form keeps GSale initialization on.
    ''' </summary>
    Public Function Init() As Boolean
        Init = Init(True)
    End Function

    ''' <summary>
    ''' Runs the whole start-up only while InitOK is False, so later calls return True at once. Each
    ''' step runs only if every earlier one succeeded, so the result is that of the first failing
    ''' step. A failed start leaves InitOK False and can be retried.
    ''' </summary>
    Public Function Init(initGSale As Boolean) As Boolean
        Dim strLocalIniFile As String
        Dim strDBFolder As String
        Dim strDBFileName As String

        Init = True

        If Not InitOK Then

            With MyGBasic
                ' GBasic must come first: its Error object is kept in [Error], and its paths and
                ' active season code feed every later step.
                Init = .Init(True, "", "")
                [Error] = GBasicGBGlobal_definst.GB.Error
                If Init Then Init = MyGData.Init()
                If Init And initGSale Then Init = GSaleGSLGlobal_definst.GSL.Init()
                If Init Then
                    ' With an active season, for example code S1, the ini used is
                    ' LocalIni\S1\GTransmission.ini. It is copied from the shared
                    ' LocalIni\GTransmission.ini only when the season copy is absent, so changes
                    ' made to a season copy are kept. With no season the shared file is used
                    ' directly.
                    If GBasicGBGlobal_definst.GB.ActiveSeasonCode <> "" Then
                        'Creer le dossier de la session si il existe pas
                        If Not Directory.Exists(GBasicGBGlobal_definst.GB.GLocalPath & "\LocalIni" & "\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode) Then
                            MkDir(GBasicGBGlobal_definst.GB.GLocalPath & "\LocalIni" & "\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode)
                        End If
                        'Copier le fichier GTransmission.ini au dossier de la session
                        If Dir(GBasicGBGlobal_definst.GB.GLocalPath & "\LocalIni" & "\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode & "\GTransmission.ini", FileAttribute.Normal) = "" Then
                            FileCopy(GBasicGBGlobal_definst.GB.GLocalPath & "\LocalIni" & "\" & "GTransmission.ini", _
                                     GBasicGBGlobal_definst.GB.GLocalPath & "\LocalIni" & "\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode & "\GTransmission.ini")
                        End If

                        strLocalIniFile = GBasicGBGlobal_definst.GB.GLocalPath & "\LocalIni" & "\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode & "\GTransmission.ini"
                    Else
                        strLocalIniFile = GBasicGBGlobal_definst.GB.GLocalPath & "\LocalIni" & "\" & "GTransmission.ini"
                    End If
                    ' Config must point at the chosen ini before any ReadString below and before
                    ' ReadConfig.
                    Config.Init(strLocalIniFile)

                End If
                If Init Then
                    ' The Message entry is a path relative to G7Path that is handed to the message
                    ' module; a failed read is reported as a configuration error naming
                    ' GTransmission.ini.
                    Init = Config.ReadString("Database", "Message", "", PathFile, False)
                    If Not Init Then
                        GBasicGBGlobal_definst.GB.ErrorInitMessage(GGBasic.MessageForInit(GGBasic.EInitMessages.MsgErrorReadConfig) & " GTransmission.ini", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "")
                    End If

                    If Init Then
                        Init = GGlobal.MMessage.Init(GBasicGBGlobal_definst.GB.G7Path & "\" & PathFile)
                        If Not Init Then
                            GBasicGBGlobal_definst.GB.ErrorInitMessage(GGBasic.MessageForInit(GGBasic.EInitMessages.MsgErrorInitModule) & " GTransmission", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "")
                        End If
                    End If
                End If
                If Init Then
                    ' PathFile is reused here, so the Message value read above is no longer held
                    ' after this line.
                    Init = Config.ReadString("Database", "GTransmission", "", PathFile, False)
                    If Not Init Then
                        GBasicGBGlobal_definst.GB.ErrorInitMessage(GGBasic.MessageForInit(GGBasic.EInitMessages.MsgErrorReadConfig) & " GTransmission.ini", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "")
                    End If

                    If Init Then
                        ' With a configured value TRANS and season S1 the DSN becomes TRANSS1, so
                        ' each season opens its own data source.
                        DSN = PathFile & GBasicGBGlobal_definst.GB.ActiveSeasonCode
                        Init = MDB.Init(DSN)
                        ' When the season DSN fails to open, a season folder is made under
                        ' LOCALDB. The template GTransmission.mdb is copied there only if the
                        ' season has no copy yet, and an Access DSN of the same name is registered
                        ' for that file. The open is then tried once more, and only this second
                        ' failure is reported.
                        If Not Init Then
                            strDBFolder = GBasicGBGlobal_definst.GB.GLocalPath & "\" & "LOCALDB" & "\" & GBasicGBGlobal_definst.GB.ActiveSeasonCode
                            If Not Directory.Exists(strDBFolder) Then MkDir(strDBFolder)

                            strDBFileName = "GTransmission.mdb"
                            If Dir(strDBFolder & "\" & strDBFileName, FileAttribute.Normal) = "" Then
                                FileCopy(GBasicGBGlobal_definst.GB.GLocalPath & "\" & "LOCALDB" & "\" & strDBFileName, strDBFolder & "\" & strDBFileName)
                            End If

                            Dim SeasonDsn As New GDsn

                            SeasonDsn.InitAccess(DSN, strDBFolder & "\" & strDBFileName)
                            SeasonDsn.AddNew(False)

                            Init = MDB.Init(DSN)
                        End If
                        If Not Init Then
                            GBasicGBGlobal_definst.GB.ErrorInitMessage(GGBasic.MessageForInit(GGBasic.EInitMessages.MsgErrorReadConfig) & " GTransmission.mdb", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "")
                        End If
                    End If
                End If
                ' ReadConfig runs last, only after the ini and the database have both been opened.
                If Init Then
                    ' Read CONFIG
                    ReadConfig()
                End If

            End With
            ' Only a full success sets InitOK, so after an error the next call runs every step
            ' again.
            InitOK = Init
        End If


    End Function
    ''' <summary>
    ''' Loads the FTP passive mode flag, with True as the default when the ini gives none.
    ''' </summary>
    Private Sub ReadConfig()
        Config.ReadBoolean("FTP", "PassiveMode", True, bFTPPassiveMode)
    End Sub

    ''' <summary>
    ''' The transaction and query wrappers use MDB directly, so after DisconnectDB they need
    ''' ConnectDB first.
    ''' </summary>
    Public Function BeginTransaction() As Boolean
        BeginTransaction = MDB.BeginTransaction()
    End Function

    Public Function EndTransaction(ByRef Result As Boolean) As Boolean
        EndTransaction = MDB.EndTransaction(Result)
    End Function

    Public Function ExecuteQueryWithResult(ByRef Query As String, ByRef Result As GMDBResultSet, ByRef Nbr As Integer) As Boolean
        ExecuteQueryWithResult = MDB.ExecuteQueryWithResult(Query, Result, Nbr)
    End Function

    Public Function FindPartialTransDate(ByRef CompanyCode As GBString, ByVal TFunction As ETypeOfTransmission, ByRef PartTransDate As GPartialTransDate) As Boolean
        FindPartialTransDate = MTransmission.FindPartialTransDate(CompanyCode, TFunction, PartTransDate)
    End Function

    Public Function FindTransmissionState(ByRef CashDeskCode As GBString, ByRef TFunction As ETransmissionDirection, ByRef TransmissionState As GTransmissionState) As Boolean
        FindTransmissionState = MTransmission.FindTransmissionState(CashDeskCode, TFunction, TransmissionState)
    End Function

    Public Function FindFirstTransmissionState(ByRef CashDeskCode As GBString, ByRef TFunction As ETransmissionDirection, ByRef TransmissionState As GTransmissionState) As Boolean
        FindFirstTransmissionState = MTransmission.FindFirstTransmissionState(CashDeskCode, TFunction, TransmissionState)
    End Function

    Public Function FindNextTransmissionState(ByRef TransmissionState As GTransmissionState) As Boolean
        FindNextTransmissionState = MTransmission.FindNextTransmissionState(TransmissionState)
    End Function

    Public Function FindAccountState(ByRef CompanyCode As GBString, ByRef InternalRef As GBString, ByRef AccountState As GAccountState) As Boolean
        FindAccountState = MTransmission.FindAccountState(CompanyCode, InternalRef, AccountState)
    End Function

    Public Function FindFirstAccountState(ByRef CompanyCode As GBString, ByRef AccountingDate As GBDate, ByRef AccountState As GAccountState) As Boolean
        FindFirstAccountState = MTransmission.FindFirstAccountState(CompanyCode, AccountingDate, AccountState)
    End Function

    Public Function FindNextAccountState(ByRef AccountState As GAccountState) As Boolean
        FindNextAccountState = MTransmission.FindNextAccountState(AccountState)
    End Function

    Public Function DeleteAllTransmissionConfig(ByVal CompanyCode As GBString, ByVal GCommit As Boolean) As Boolean
        DeleteAllTransmissionConfig = MTransmission.DeleteAllTransmissionConfig(CompanyCode, GCommit)
    End Function

    Public Function FindSCTransmissionState(ByRef CompanyCode As GBString, ByRef NameConfig As GBString, ByRef SCTransmissionState As GSCTransmissionState) As Boolean
        FindSCTransmissionState = MTransmission.FindSCTransmissionState(CompanyCode, NameConfig, SCTransmissionState)
    End Function

    Public Function FindFirstSCTransmissionState(ByRef CompanyCode As GBString, ByRef SCTransmissionState As GSCTransmissionState) As Boolean
        FindFirstSCTransmissionState = MTransmission.FindFirstSCTransmissionState(CompanyCode, SCTransmissionState)
    End Function

    Public Function FindNextSCTransmissionState(ByRef SCTransmissionState As GSCTransmissionState) As Boolean
        FindNextSCTransmissionState = MTransmission.FindNextSCTransmissionState(SCTransmissionState)
    End Function

    Public Function CopyCashState(ByVal TC As GTransmissionConfig, ByVal SCashStates As GCollectionGSCashState, ByVal CashDeskCode As GBString, ByVal bBatch As Boolean) As Boolean
        CopyCashState = MTransmission.CopyCashState(TC, SCashStates, CashDeskCode, bBatch)
    End Function

    Public Function GetGDCashDesks(ByVal CompanyCode As GBString, ByVal CashDeskCode As GBString, ByVal CashDeskLists As GCollectionGCashDeskList) As Boolean
        GetGDCashDesks = MTransmission.GetGDCashDesks(CompanyCode, CashDeskCode, CashDeskLists)
    End Function

    Public Function GetAllConfiguredCashDesks(ByVal CompanyCode As GBString, ByVal CashDeskCode As GBString, ByVal CashDeskLists As GCollectionGCashDeskList) As Boolean
        GetAllConfiguredCashDesks = MTransmission.GetAllConfiguredCashDesks(CompanyCode, CashDeskCode, CashDeskLists)
    End Function

    Public Function BasicZipImportExport(ByRef SourcePath As String, ByRef DestinationFile As String, ByRef multivolume As Boolean) As Boolean
        BasicZipImportExport = MCopyGD.BasicZipImportExport(SourcePath, DestinationFile, multivolume)
    End Function

    Public Function BasicUnZipImportExport(ByRef SourceFile As String) As Boolean
        BasicUnZipImportExport = MCopyGD.BasicUnZipImportExport(SourceFile)
    End Function

    Public Function ScrubCashDesk(ByRef CompanyCode As GBString, ByRef CashDeskCode As GBString) As Boolean
        ScrubCashDesk = MTransmission.ScrubCashDesk(CompanyCode, CashDeskCode)
    End Function

    Public Function CreateInvoicingPEBase(ByRef p_companyCode As GBString, ByRef pd_startDate As GBDate, ByRef pd_endDate As GBDate, ByRef pb_checkConsecutive As Boolean) As EFunctionReturn

        CreateInvoicingPEBase = MInvoicingPE.CreatePartialExportBase(p_companyCode, pd_startDate, pd_endDate, pb_checkConsecutive)
    End Function

    Public Function MarkAndSaveInvoicing(ByRef p_companyCode As GBString, ByRef p_partialTransDate As GPartialTransDate, ByRef pd_startDate As GBDate, ByRef pd_endDate As GBDate) As Boolean

        MarkAndSaveInvoicing = MInvoicingPE.MarkAndSave(p_companyCode, p_partialTransDate, pd_startDate, pd_endDate)
    End Function


    Public Function CreateAccountingPEBase(ByRef p_companyCode As GBString, ByRef pd_startDate As GBDate, ByRef pd_endDate As GBDate) As EFunctionReturn

        CreateAccountingPEBase = MAccountingPE.CreatePartialExportBase(p_companyCode, pd_startDate, pd_endDate)
    End Function

    Public Function MarkAndSaveAccounting(ByRef p_companyCode As GBString, ByRef p_partialTransDate As GPartialTransDate, ByRef pd_startDate As GBDate, ByRef pd_endDate As GBDate) As Boolean

        MarkAndSaveAccounting = MAccountingPE.MarkAndSave(p_companyCode, p_partialTransDate, pd_startDate, pd_endDate)
    End Function

    Public Function ImportBaseInAccounting(ByRef p_transmissionMode As GDeclaration.ETransMode, ByRef p_companyCode As GBString, ByRef ps_abortFile As String) As GDeclaration.EFunctionReturn

        ImportBaseInAccounting = MAccountingPI.ImportBase(p_transmissionMode, p_companyCode, ps_abortFile)
    End Function

    Public Function ImportBaseInInvoicing(ByRef p_transmissionMode As GDeclaration.ETransMode, ByRef p_companyCode As GBString, ByRef ps_abortFile As String) As GDeclaration.EFunctionReturn

        ImportBaseInInvoicing = MInvoicingPI.ImportBase(p_transmissionMode, p_companyCode, ps_abortFile)
    End Function

    ''' <summary>
    ''' Works out the next export window from the stored partial transmission date. If the last date
    ''' is 10 March and today is 12 March, the start is 11 March; if the last date is today, the
    ''' start is today. A date after today, or no stored record, leaves the start null. The end is
    ''' always the current date and time.
    ''' </summary>
    Public Sub GetDatesFromPTD(ByRef p_companyCode As GBString, ByRef p_typeOfTransmission As ETypeOfTransmission, ByRef pd_startDate As GBDate, ByRef pd_endDate As GBDate)
        Dim pt_now As New GBDate
        Dim st_ptd As New GPartialTransDate

        pt_now.Value = Now
        If FindPartialTransDate(p_companyCode, p_typeOfTransmission, st_ptd) Then
            If st_ptd.TransmissionDate.IsDayInfTo(pt_now) Then
                pd_startDate.Value = DateAdd(DateInterval.Day, 1, st_ptd.TransmissionDate.Value)
            ElseIf st_ptd.TransmissionDate.IsDayEgalTo(pt_now) Then
                pd_startDate.Value = st_ptd.TransmissionDate.Value
            Else
                pd_startDate.SetDateTimeNull()
            End If
        Else
            pd_startDate.SetDateTimeNull()
        End If

        pd_endDate.Value = pt_now.Value
    End Sub

    ''' <summary>
    ''' Releases any current connection before opening a new one on DSN, so it can be called
    ''' repeatedly. DSN must already have been set by Init.
    ''' </summary>
    Public Function ConnectDB() As Boolean
        DisconnectDB()
        MDB = New GMDB
        ConnectDB = MDB.Init(DSN)
    End Function

    ''' <summary>
    ''' Disposes and clears MDB, after which BaseType falls back to DriverNULL.
    ''' </summary>
    Public Sub DisconnectDB()
        If MDB IsNot Nothing Then
            MDB.Dispose()
            MDB = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Creates the config, message, database and per-domain helper objects that Init and the
    ''' pass-through functions delegate to. Because New calls it, each instance starts with its own
    ''' fresh objects.
    ''' </summary>
    Private Sub Class_Initialize()
        Config = New GConfig
        MMessage = New GMMessage
        MDB = New GMDB

        MTransmission = New GMTransmission
        MCopyGD = New GMCopyGD
        MAccountingPE = New GMAccountSQLPE
        MAccountingPI = New GMAccountSQLPI
        MInvoicingPE = New GMInvoiceSQLPE
        MInvoicingPI = New GMInvoiceSQLPI
    End Sub

    ''' <summary>
    ''' Class_Initialize creates Config and MDB, which Init relies on.
    ''' </summary>
    Public Sub New()
        ConfigMail = New GConfigMail
        TransNet = New GTransNet
        Class_Initialize()
    End Sub

    ''' <summary>
    ''' Copies every row of Result into the table DataBaseName_TableName of DestMDB. The column
    ''' names and DAO types come from TableName in a fresh copy of the DataBaseName model database,
    ''' and each value is looked up in Result by that name, so Result must use the same column
    ''' names. It returns False and inserts nothing when an argument is missing, the model copy
    ''' fails, the column counts differ, or the target table can neither be found nor created.
    ''' </summary>
    Public Function CopyDataForPartialTrans(ByVal DataBaseName As String, ByVal TableName As String, ByVal Result As GMDBResultSet, ByVal DestMDB As GMDB) As Boolean
        '**********************************************************************************************************************************
        ' Objet    : Permet d'inserer des données dans la base de transfert selon la source
        '**********************************************************************************************************************************

        Dim SrcMDBResultSet As DAO.Recordset
        Dim SrcField As DAO.Field
        Dim NbrEnreg As Integer
        Dim SrcMDB As GMDBDAO
        Dim RPath As String
        Dim pdb_FileOK As Boolean
        Dim pdb_FileCopied As Boolean
        Dim pe_Begin As Boolean
        Dim pstr_Query As String
        Dim pstr_Values As String
        'Objet GData
        Dim pgc_GString As GBString
        Dim pgc_GFloat As GBDouble
        Dim pgc_GBoolean As GBBoolean
        Dim pgc_GDate As GBDate


        If Result Is Nothing Or DestMDB Is Nothing Then
            CopyDataForPartialTrans = False
            Exit Function
        End If

        If String.IsNullOrEmpty(DataBaseName) Or String.IsNullOrEmpty(TableName) Then
            CopyDataForPartialTrans = False
            Exit Function
        End If

        ' The working copy under Model\PartialDataTransfer is deleted and recopied from modeldb on
        ' every call. An exception in the delete or the copy ends the function with False.
        RPath = GBasicGBGlobal_definst.GB.G7Path & "\Model\PartialDataTransfer\" & DataBaseName & ".mdb"

        pdb_FileCopied = False
#Disable Warning BC42016 ' Conversion implicite de 'Exception' en 'String'.
        Try
            If File.Exists(RPath) Then
                File.Delete(RPath)
            End If
            pdb_FileCopied = GBasicGBGlobal_definst.GB.CopyFile(GBasicGBGlobal_definst.GB.G7Path & "\modeldb\" & DataBaseName & ".mdb", RPath, True)
        Catch ex As Exception
            CopyDataForPartialTrans = False
            Exit Function
        End Try

        SrcMDB = New GMDBDAO
        pdb_FileOK = pdb_FileCopied
        If pdb_FileOK Then pdb_FileOK = SrcMDB.Init(RPath)
        SrcMDBResultSet = Nothing
        ' The SELECT * is used only for its Fields collection, which supplies the names and types;
        ' its rows are not copied.
        If pdb_FileOK Then pdb_FileOK = SrcMDB.ExecuteQueryWithResult("SELECT * FROM " & TableName, SrcMDBResultSet, NbrEnreg)
        ' Only the number of columns is compared: with 12 columns in Result and 12 in the model
        ' table the copy goes ahead, whatever the names are.
        If pdb_FileOK Then pdb_FileOK = Result.FieldCount = SrcMDBResultSet.Fields.Count

        'Si le nombre de champs correspond aux champs de la table modele alors
        'on verifie que la table de transfert existe, sinon
        'on execute la creation de la table à partir d'un fichier JPA
        'puis on copie les données
        If pdb_FileOK Then
            ' A TOP 1 query probes whether the target table exists; if it fails, the table is
            ' created from the model script before any insert.
            pstr_Query = "SELECT TOP 1 * FROM " & DataBaseName & "_" & TableName
            Dim pdbResultSet As GMDBResultSet = Nothing
            pdb_FileOK = DestMDB.ExecuteQueryWithResultNoNbr(pstr_Query, pdbResultSet)
            If pdbResultSet IsNot Nothing Then
                pdbResultSet.Close()
            End If
            If Not pdb_FileOK Then
                pdb_FileOK = CreateTableInTranfertDB(DestMDB, TableName, DataBaseName)
            End If
        End If

        ' These holders are reused for every row; each SQLToVB call replaces the previous value
        ' before it is formatted.
        pgc_GString = New GBString
        pgc_GFloat = New GBDouble
        pgc_GBoolean = New GBBoolean
        pgc_GDate = New GBDate

        If pdb_FileOK Then
            ' Result is rewound first and read to its end, so the caller finds it at EOF
            ' afterwards.
            Result.MoveFirst()
            Do While Not Result.EOF
                pe_Begin = True
                ' Each row becomes one statement, for example INSERT INTO Base_Table (Code,Amount)
                ' VALUES('A',NULL) when Amount is null in Result.
                pstr_Query = "INSERT INTO " & DataBaseName & "_" & TableName & " ("
                pstr_Values = " VALUES("
                For Each SrcField In SrcMDBResultSet.Fields
                    If pe_Begin Then
                        pe_Begin = False
                    Else
                        pstr_Query = pstr_Query & ","
                        pstr_Values = pstr_Values & ","
                    End If
                    pstr_Query = pstr_Query & SrcField.Name
                    If Not IsDBNull(Result.rdoColumns(SrcField.Name).Value) Then
                        ' The DAO type of the model field decides the formatting. Booleans and
                        ' dates are formatted for DestMDB's driver type, since their literal
                        ' syntax depends on the driver.
                        Select Case SrcField.Type
                            Case DAO.DataTypeEnum.dbText, DAO.DataTypeEnum.dbChar, DAO.DataTypeEnum.dbGUID
                                pgc_GString.SQLToVB(Result.rdoColumns(SrcField.Name).Value)
                                pstr_Values = pstr_Values & pgc_GString.VBtoSQL()
                            Case DAO.DataTypeEnum.dbInteger, DAO.DataTypeEnum.dbLong, DAO.DataTypeEnum.dbDecimal _
                             , DAO.DataTypeEnum.dbSingle, DAO.DataTypeEnum.dbBigInt, DAO.DataTypeEnum.dbByte _
                             , DAO.DataTypeEnum.dbNumeric
                                ' Integer and decimal values are inserted in the invariant culture
                                ' (a point as decimal separator) and with no quoting.
                                pstr_Values = pstr_Values & Convert.ToString(Result.rdoColumns(SrcField.Name).Value, Globalization.CultureInfo.InvariantCulture)
                            Case DAO.DataTypeEnum.dbDouble
                                pgc_GFloat.SQLToVB(Result.rdoColumns(SrcField.Name).Value)
                                pstr_Values = pstr_Values & pgc_GFloat.VBtoSQL
                            Case DAO.DataTypeEnum.dbBoolean
                                pgc_GBoolean.SQLToVB(Result.rdoColumns(SrcField.Name).Value)
                                pstr_Values = pstr_Values & pgc_GBoolean.VBtoSQL(DestMDB.BaseType)
                            Case DAO.DataTypeEnum.dbTimeStamp, DAO.DataTypeEnum.dbDate, DAO.DataTypeEnum.dbTime
                                pgc_GDate.SQLToVB(Result.rdoColumns(SrcField.Name).Value)
                                ' A date whose time part is null is written as a date-only
                                ' literal, otherwise as a date-time literal.
                                If pgc_GDate.TimeIsNull Then
                                    pstr_Values = pstr_Values & pgc_GDate.DateVBtoSQL(DestMDB.BaseType)
                                Else
                                    pstr_Values = pstr_Values & pgc_GDate.DateTimeVBtoSQL(DestMDB.BaseType)
                                End If
                            ' Memo and binary contents are never copied; the column is always
                            ' written as NULL.
                            Case DAO.DataTypeEnum.dbMemo
                                pstr_Values = pstr_Values & "NULL"
                            Case DAO.DataTypeEnum.dbVarBinary, DAO.DataTypeEnum.dbBinary, DAO.DataTypeEnum.dbLongBinary
                                pstr_Values = pstr_Values & "NULL"
                        End Select
                    Else
                        pstr_Values = pstr_Values & "NULL"
                    End If
                Next
                pstr_Query = pstr_Query & ")" & pstr_Values & ")"
                ' On the first failed insert the source objects are released and False is
                ' returned; rows inserted by earlier iterations are not removed here.
                If Not DestMDB.ExecuteQuery(pstr_Query) Then
                    If SrcMDBResultSet IsNot Nothing Then
                        SrcMDBResultSet.Close()
                    End If
                    If SrcMDB IsNot Nothing Then
                        SrcMDB.Dispose()
                    End If
                    CopyDataForPartialTrans = False
                    Exit Function
                End If

                Result.MoveNext()
            Loop
        End If

        If SrcMDBResultSet IsNot Nothing Then
            SrcMDBResultSet.Close()
        End If
        If SrcMDB IsNot Nothing Then
            SrcMDB.Dispose()
        End If
        ' True here only if the copy, the checks, the table probe or creation, and every insert
        ' succeeded.
        CopyDataForPartialTrans = pdb_FileOK
#Enable Warning BC42016 ' Conversion implicite de 'Exception' en 'String'.
    End Function

    ''' <summary>
    ''' Runs the CREATE TABLE statement for tableName from the script C&lt;DataBaseName&gt;.jpa in
    ''' ModelDB, renaming the table to DataBaseName_tableName. Each line is decrypted before it is
    ''' inspected. Lines are ignored until one containing CREATE and TABLE ends with the table name.
    ''' Later lines, except those starting with #, are type-converted and appended until a line that
    ''' is just GO. That line executes the collected statement and clears the buffer, so further
    ''' lines are ignored until another matching CREATE line.
    ''' </summary>
    Public Function CreateTableInTranfertDB(ByVal DestMDB As GMDB, ByVal tableName As String, ByVal DataBaseName As String) As Boolean
        Dim pb_FileOK As Boolean
        Dim pjpa_Reader As StreamReader
        Dim pstr_Query As String
        Dim pstr_QueryLine As String

        Dim objDataCrypt As GBasic.GCryptor

        pb_FileOK = True
        pstr_QueryLine = String.Empty
        Dim pstr_JPAFile As String

        objDataCrypt = New GCryptor(GCryptor.ECryptorCodingType.NiodCoding)

        pstr_JPAFile = GBasicGBGlobal_definst.GB.G7Path & "\ModelDB\" & "C" & DataBaseName & ".jpa"

#Disable Warning BC42016 ' Conversion implicite de 'Exception' en 'String'.
        Try
            ' A script file that cannot be opened makes the method return False without touching
            ' DestMDB.
            pjpa_Reader = New StreamReader(pstr_JPAFile, System.Text.Encoding.Default)
        Catch ex As Exception
            CreateTableInTranfertDB = False
            Exit Function
        End Try
        Do While Not pjpa_Reader.EndOfStream
            pstr_Query = pjpa_Reader.ReadLine()

            'The crypted base is used as model
            pstr_Query = objDataCrypt.Decrypt(pstr_Query)

            'Look for the begging of the create table request 
            If pstr_Query.ToUpper.Contains("CREATE") And pstr_Query.ToUpper.Contains("TABLE") And pstr_Query.ToUpper.EndsWith(" " & tableName.ToUpper) Then
                ' Starts a new buffer from the CREATE line. With tableName Orders and DataBaseName
                ' GA, "CREATE TABLE Orders" becomes "CREATE TABLE GA_Orders".
                pstr_QueryLine = pstr_Query.Replace(" " & tableName, " " & DataBaseName & "_" & tableName)
            Else
                'Let's complete the request
                If Not String.IsNullOrEmpty(pstr_QueryLine) Then
                    'End of the request
                    If pstr_Query.ToUpper.Trim() = "GO" Then
#Disable Warning BC42016 ' Conversion implicite de 'Exception' en 'String'.
                        Try
                            ' An exception here is recorded in [Error] together with the failing
                            ' statement, and the reader is closed before returning False. A plain
                            ' False result from ExecuteQuery is kept in pb_FileOK instead, and
                            ' reading goes on.
                            pb_FileOK = DestMDB.ExecuteQuery(pstr_QueryLine)
                            pstr_QueryLine = String.Empty
                        Catch ex As Exception
                            [Error].InitWithString(ex.Message, GBasic.GDeclaration.EErrorLevel.ErrorCommentary, "GGTransmission", "CreateTableInTranfertDB", pstr_QueryLine, "", 0, "")
                            pjpa_Reader.Close()
                            CreateTableInTranfertDB = False
                            Exit Function
                        End Try
                    Else
                        ' Lines whose first non-blank character is # are skipped and never reach
                        ' the buffer.
                        Dim FirstCharacter As String = Left(Trim(pstr_Query), 1)
                        If FirstCharacter = "#" Then
                            Continue Do
                        End If
                        ' Lines are joined with no separator, so each script line must carry its
                        ' own spacing.
                        pstr_QueryLine = pstr_QueryLine + ChangeType(pstr_Query)
                    End If
                End If
            End If
        Loop
        pjpa_Reader.Close()
        pjpa_Reader.Dispose()
        ' The result reflects the last executed statement.
        CreateTableInTranfertDB = pb_FileOK
    End Function

    ''' <summary>
    ''' Maps SQL Server type names in a script line to Access names, for example " nvarchar(" to "
    ''' varchar(" and " int " to " long ". The spaces around each name stop it matching inside a
    ''' longer word, so " int " does not match within "tinyint".
    ''' </summary>
    Private Function ChangeType(ByVal strSrc As String) As String
        '**********************************************************************************************************************************
        ' Objet    : Permet d'adapter les types de la requete de creation des tables
        ' Organise : SQL, OLE ou ODBC
        '**********************************************************************************************************************************
        ChangeType = strSrc

        If strSrc.ToLower.Contains(" tinyint ") Then ChangeType = strSrc.Replace(" tinyint ", " byte ")
        If strSrc.ToLower.Contains(" int ") Then ChangeType = strSrc.Replace(" int ", " long ")
        If strSrc.ToLower.Contains(" nchar ") Then ChangeType = strSrc.Replace(" nchar ", " char ")
        If strSrc.ToLower.Contains(" nchar(") Then ChangeType = strSrc.Replace(" nchar(", " char(")
        If strSrc.ToLower.Contains(" nvarchar ") Then ChangeType = strSrc.Replace(" nvarchar ", " varchar ")
        If strSrc.ToLower.Contains(" nvarchar(") Then ChangeType = strSrc.Replace(" nvarchar(", " varchar(")
        If strSrc.ToLower.Contains(" text ") Then ChangeType = strSrc.Replace(" text ", " longtext ")

    End Function

    ''' <summary>
    ''' Inserts every row of a DAO recordset into destTableName of the accounting or invoicing
    ''' database. Destination, compared case-insensitively with GACCOUNT or GINVOICING, chooses the
    ''' database, and that module's base type drives boolean and date formatting. The recordset is
    ''' closed before returning, on success and on failure, so the caller must not use it
    ''' afterwards.
    ''' </summary>
    Public Function CopyDataFromPartialTrans(ByVal Recordset As DAO.Recordset, ByVal Destination As String, ByVal destTableName As String) As Boolean

        Dim pdb_FileOK As Boolean
        Dim SrcField As DAO.Field
        Dim pstr_Query As String
        Dim pstr_Values As String
        Dim pe_TypeData As GBasic.GDeclaration.EDBDriverType
        'Objet GData
        Dim pgc_GString As GBString
        Dim pgc_GFloat As GBDouble
        Dim pgc_GBoolean As GBBoolean
        Dim pgc_GDate As GBDate

        pdb_FileOK = Not String.IsNullOrEmpty(destTableName) And Not Recordset Is Nothing And Not String.IsNullOrEmpty(Destination)
        If pdb_FileOK Then

            ' Assigning Nothing gives the enum its zero value, which is what the check below sees
            ' when Destination names neither module.
            pe_TypeData = Nothing

            If Destination.ToUpper = "GACCOUNT" Then
                pe_TypeData = GAccountGAGlobal_definst.GA.BaseType
            ElseIf Destination.ToUpper = "GINVOICING" Then
                pe_TypeData = GInvoicingGIGlobal_definst.GI.BaseType
            End If

            If pe_TypeData = 0 Then
                CopyDataFromPartialTrans = False
                Exit Function
            End If

            ' MoveFirst is skipped for an empty recordset, where EOF already ends the loop.
            If Recordset.RecordCount > 0 Then Recordset.MoveFirst()

            Do While Not Recordset.EOF
                Dim pe_Begin As Boolean
                pe_Begin = True
                pstr_Query = "INSERT INTO " & destTableName & " ("
                ' The closing parenthesis of the column list is carried at the start of the values
                ' part, so one ")" after the loop finishes the statement.
                pstr_Values = ") VALUES("
                For Each SrcField In Recordset.Fields
                    If pe_Begin Then
                        pe_Begin = False
                    Else
                        pstr_Query = pstr_Query & ","
                        pstr_Values = pstr_Values & ","
                    End If
                    pstr_Query = pstr_Query & SrcField.Name
                    If Not IsDBNull(SrcField.Value) Then
                        Select Case SrcField.Type
                            Case DAO.DataTypeEnum.dbText, DAO.DataTypeEnum.dbChar, DAO.DataTypeEnum.dbGUID
                                pgc_GString = New GBString
                                pgc_GString.SQLToVB(SrcField.Value)
                                pstr_Values = pstr_Values & pgc_GString.VBtoSQL()
                            Case DAO.DataTypeEnum.dbInteger, DAO.DataTypeEnum.dbLong, DAO.DataTypeEnum.dbDecimal _
                             , DAO.DataTypeEnum.dbSingle, DAO.DataTypeEnum.dbBigInt, DAO.DataTypeEnum.dbByte _
                             , DAO.DataTypeEnum.dbNumeric
                                pstr_Values = pstr_Values & Convert.ToString(SrcField.Value, Globalization.CultureInfo.InvariantCulture)
                            Case DAO.DataTypeEnum.dbDouble
                                pgc_GFloat = New GBDouble
                                pgc_GFloat.SQLToVB(SrcField.Value)
                                pstr_Values = pstr_Values & pgc_GFloat.VBtoSQL
                            Case DAO.DataTypeEnum.dbBoolean
                                pgc_GBoolean = New GBBoolean
                                ' Boolean values are read as coming from an ADO driver, then
                                ' written for the target's driver type.
                                pgc_GBoolean.SQLToVB(SrcField.Value, GBasic.GDeclaration.EDBDriverType.DriverADO)
                                pstr_Values = pstr_Values & pgc_GBoolean.VBtoSQL(pe_TypeData)
                            Case DAO.DataTypeEnum.dbTimeStamp, DAO.DataTypeEnum.dbDate, DAO.DataTypeEnum.dbTime
                                pgc_GDate = New GBDate
                                pgc_GDate.SQLToVB(SrcField.Value)
                                If pgc_GDate.TimeIsNull Then
                                    pstr_Values = pstr_Values & pgc_GDate.DateVBtoSQL(pe_TypeData)
                                Else
                                    pstr_Values = pstr_Values & pgc_GDate.DateTimeVBtoSQL(pe_TypeData)
                                End If
                            Case DAO.DataTypeEnum.dbMemo
                                pstr_Values = pstr_Values & "NULL"
                            Case DAO.DataTypeEnum.dbVarBinary, DAO.DataTypeEnum.dbBinary, DAO.DataTypeEnum.dbLongBinary
                                pstr_Values = pstr_Values & "NULL"
                        End Select
                    Else
                        pstr_Values = pstr_Values & "NULL"
                    End If
                Next
                pstr_Query = pstr_Query & pstr_Values & ")"
                ' Any Destination other than GACCOUNT that reaches this point is GINVOICING, since
                ' every other value returned earlier.
                If Destination.ToUpper = "GACCOUNT" Then
                    pdb_FileOK = GAccountGAGlobal_definst.GA.ExecuteQuery(pstr_Query)
                Else
                    pdb_FileOK = GInvoicingGIGlobal_definst.GI.ExecuteQuery(pstr_Query)
                End If

                If Not pdb_FileOK Then
                    If Recordset IsNot Nothing Then
                        Recordset.Close()
                    End If
                    Recordset = Nothing
                    CopyDataFromPartialTrans = False
                    Exit Function
                End If

                Recordset.MoveNext()
            Loop
            If Recordset IsNot Nothing Then
                Recordset.Close()
            End If
            Recordset = Nothing
        End If
        CopyDataFromPartialTrans = pdb_FileOK

    End Function

    ''' <summary>
    ''' Opens Transmission.log for the complete history. When initFileLast is True it also opens
    ''' TransmissionLast.log and resets it on each such call.
    ''' </summary>
    Public Sub InitLogFile(ByVal initFileLast As Boolean)
        LogFileComplete = New GBasic.GLogFile
        LogFileComplete.Init("Transmission.log")
        If initFileLast Then
            LogFileLast = New GBasic.GLogFile
            LogFileLast.Init("TransmissionLast.log")
            LogFileLast.Reset()
        End If

    End Sub
    ''' <summary>
    ''' Writes the same message to each log that InitLogFile opened; the optional flags pass through
    ''' to GLogFile.Log.
    ''' </summary>
    Public Sub LogMessage(ByVal msg As String, Optional ByVal withDateHour As Boolean = False, Optional ByVal withCRLF As Boolean = True)
        If LogFileComplete IsNot Nothing Then LogFileComplete.Log(msg, withDateHour, withCRLF)
        If LogFileLast IsNot Nothing Then LogFileLast.Log(msg, withDateHour, withCRLF)
    End Sub
    ''' <summary>
    ''' Only the complete log gets the skipped line.
    ''' </summary>
    Public Sub LogSkipLine()
        If LogFileComplete IsNot Nothing Then LogFileComplete.SkipLine()
    End Sub
    ''' <summary>
    ''' Returns the complete log's text after calling ShrinkKeepLines(200) on it. If either step
    ''' fails, GBasic's error is shown in a message box and an empty string is returned; no open log
    ''' also gives an empty string.
    ''' </summary>
    Public Function GetLogText() As String
        Dim listText As String
        If LogFileComplete Is Nothing Then
            GetLogText = String.Empty
            Exit Function
        End If
        listText = String.Empty

        If Not LogFileComplete.ShrinkKeepLines(200) Then
            MsgBox(MyGBasic.Error.ToString)
            GetLogText = ""
            Exit Function
        End If
        If Not LogFileComplete.GetText(listText) Then
            MsgBox(MyGBasic.Error.ToString)
            GetLogText = ""
            Exit Function
        End If
        GetLogText = listText
    End Function
    ''' <summary>
    ''' Only the complete log is reset; TransmissionLast.log is left as it is.
    ''' </summary>
    Public Sub ResetLog()
        If LogFileComplete IsNot Nothing Then LogFileComplete.Reset()
    End Sub
End Class
