' Stand-in for the suite's GData library (general data, not available here): the GData database
' named by [Database] GData in the settings file, opened by DSN. Tables: CashDesk, Transmission,
' Company (FTP settings), DataInfo (LastUpdateDate) and Currency (Rank 1 main, 2 second).
Namespace GData

    Public Class GDeclaration
        Public Enum ETransmissionDirection
            ESend = 0
            EReceive = 1
        End Enum
    End Class

    Public Class GDataModel
        Public Enum ETransmissionDirection
            ETag = 2
        End Enum
    End Class

    Public Class GDGlobal
        Private Shared mGD As GGData
        Public Shared ReadOnly Property GD() As GGData
            Get
                If mGD Is Nothing Then mGD = New GGData
                Return mGD
            End Get
        End Property
    End Class

    Public Class GGData
        Friend DB As GBasic.GMDB

        Public Function Init() As Boolean
            Return ConnectDB()
        End Function

        Public Function ConnectDB() As Boolean
            Dim dsn As String = GBasic.GBGlobal.GB.Setting("Database", "GData")
            DB = New GBasic.GMDB
            If DB.Init(dsn) Then Return True
            GBasic.GBGlobal.GB.ErrorInitMessage(GBasic.GGBasic.MessageForInit(GBasic.GGBasic.EInitMessages.MsgErrorInitModule) & " GData " & dsn, "GGData", "ConnectDB", "")
            Return False
        End Function

        Public Sub DisconnectDB()
            If DB IsNot Nothing Then DB.Dispose()
        End Sub

        Public ReadOnly Property GSharedPath As String
            Get
                Return GBasic.GBGlobal.GB.Setting("Paths", "GSharedPath")
            End Get
        End Property

        ''' <summary>DataInfo.LastUpdateDate; the null date when there is none.</summary>
        Public ReadOnly Property LastUpdateDate As GBasic.GBDate
            Get
                Dim d As New GBasic.GBDate
                Dim rs As GBasic.GMDBResultSet = Query("SELECT LastUpdateDate FROM DataInfo")
                If rs IsNot Nothing AndAlso Not rs.EOF Then d.SQLToVB(rs.rdoColumns("LastUpdateDate").Value) Else d.SetDateTimeNull()
                Return d
            End Get
        End Property

        Public ReadOnly Property MainCurrency As String
            Get
                Return CurrencyOfRank(1)
            End Get
        End Property

        Public ReadOnly Property SecondCurrency As String
            Get
                Return CurrencyOfRank(2)
            End Get
        End Property

        Private Function CurrencyOfRank(ByVal rank As Integer) As String
            Dim rs As GBasic.GMDBResultSet = Query("SELECT Code FROM Currency WHERE Rank = @p0", rank)
            If rs Is Nothing OrElse rs.EOF Then Return ""
            Return CStr(rs.rdoColumns("Code").Value)
        End Function

        Public Function FindCashDesk(ByVal companyCode As GBasic.GBString, ByVal cashDeskCode As GBasic.GBString, ByRef cd As GCashDesk) As Boolean
            Dim rs As GBasic.GMDBResultSet = Query("SELECT CompanyCode, Code, Label, NetworkPath, UseFtp FROM CashDesk WHERE CompanyCode = @p0 AND Code = @p1", companyCode.Value, cashDeskCode.Value)
            If rs Is Nothing OrElse rs.EOF Then Return False
            If cd Is Nothing Then cd = New GCashDesk
            cd.Fill(rs)
            Return True
        End Function

        ''' <summary>The stand-in's own reads: one statement with parameters @p0, @p1, ... on the GData file; Nothing on error.</summary>
        Friend Function Query(ByVal sql As String, ByVal ParamArray args() As Object) As GBasic.GMDBResultSet
            Try
                Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & GBasic.GMDB.LocalPath(DB.FileName) & ";Pooling=False")
                    cn.Open()
                    Using cmd As New Mono.Data.Sqlite.SqliteCommand(sql, cn)
                        For i As Integer = 0 To args.Length - 1
                            cmd.Parameters.AddWithValue("@p" & i, args(i))
                        Next
                        Using rd As Mono.Data.Sqlite.SqliteDataReader = cmd.ExecuteReader()
                            Return New GBasic.GMDBResultSet(rd)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                GBasic.GBGlobal.GB.Error.InitWithString(ex.Message, GBasic.GDeclaration.EErrorLevel.ErrorLevelError, "GGData", "Query", sql)
                Return Nothing
            End Try
        End Function
    End Class

    Public Class GCashDesk
        Public Code As New GBasic.GBString
        Public CompanyCode As New GBasic.GBString
        Public Label As New GBasic.GBString
        Public NetworkPath As New GBasic.GBString
        Public UseFtp As Boolean

        ''' <summary>The master named by this cash desk's Transmission row for the direction.</summary>
        Public Function FindMaster(ByRef master As GCashDesk, ByVal direction As GDeclaration.ETransmissionDirection) As Boolean
            Dim rs As GBasic.GMDBResultSet = GDGlobal.GD.Query("SELECT Master_CompanyCode, Master_Code FROM Transmission WHERE CompanyCode = @p0 AND Code = @p1 AND TFunction = @p2", CompanyCode.Value, Code.Value, CInt(direction))
            If rs Is Nothing OrElse rs.EOF Then Return False
            If master Is Nothing Then master = New GCashDesk
            master.CompanyCode.SQLToVB(rs.rdoColumns("Master_CompanyCode").Value)
            master.Code.SQLToVB(rs.rdoColumns("Master_Code").Value)
            GDGlobal.GD.FindCashDesk(master.CompanyCode, master.Code, master)
            Return True
        End Function

        Friend Sub Fill(ByVal rs As GBasic.GMDBResultSet)
            CompanyCode.SQLToVB(rs.rdoColumns("CompanyCode").Value)
            Code.SQLToVB(rs.rdoColumns("Code").Value)
            Label.SQLToVB(rs.rdoColumns("Label").Value)
            NetworkPath.SQLToVB(rs.rdoColumns("NetworkPath").Value)
            UseFtp = CBool(rs.rdoColumns("UseFtp").Value)
        End Sub
    End Class

    Public Class GCompany
        Public FtpEnabled As Boolean
        Public FtpHost As String = ""
        Public FtpUser As String = ""
        Public FtpPassword As String = ""
    End Class

    Public Class GDataProxy
        ''' <summary>The cash desk's row, or Nothing.</summary>
        Public Shared Function GetCashDesk(ByVal companyCode As GBasic.GBString, ByVal cashDeskCode As GBasic.GBString) As GCashDesk
            Dim cd As GCashDesk = Nothing
            If GDGlobal.GD.FindCashDesk(companyCode, cashDeskCode, cd) Then Return cd
            Return Nothing
        End Function

        ''' <summary>The company's FTP settings, or Nothing.</summary>
        Public Shared Function GetCompany(ByVal companyCode As GBasic.GBString) As GCompany
            Dim rs As GBasic.GMDBResultSet = GDGlobal.GD.Query("SELECT FtpEnabled, FtpHost, FtpUser, FtpPassword FROM Company WHERE Code = @p0", companyCode.Value)
            If rs Is Nothing OrElse rs.EOF Then Return Nothing
            Dim c As New GCompany
            c.FtpEnabled = CBool(rs.rdoColumns("FtpEnabled").Value)
            c.FtpHost = If(IsDBNull(rs.rdoColumns("FtpHost").Value), "", CStr(rs.rdoColumns("FtpHost").Value))
            c.FtpUser = If(IsDBNull(rs.rdoColumns("FtpUser").Value), "", CStr(rs.rdoColumns("FtpUser").Value))
            c.FtpPassword = If(IsDBNull(rs.rdoColumns("FtpPassword").Value), "", CStr(rs.rdoColumns("FtpPassword").Value))
            Return c
        End Function

        ''' <summary>The company's cash desk flagged Central, or Nothing.</summary>
        Public Shared Function GetCentral(ByVal companyCode As String) As GCashDesk
            Dim rs As GBasic.GMDBResultSet = GDGlobal.GD.Query("SELECT CompanyCode, Code, Label, NetworkPath, UseFtp FROM CashDesk WHERE CompanyCode = @p0 AND Central = 1", companyCode)
            If rs Is Nothing OrElse rs.EOF Then Return Nothing
            Dim cd As New GCashDesk
            cd.Fill(rs)
            Return cd
        End Function

        Public Shared Function ExecuteQueryWithResult(ByVal sql As String, ByRef rs As GBasic.GMDBResultSet, ByRef count As Integer) As Boolean
            Return GDGlobal.GD.DB.ExecuteQueryWithResult(sql, rs, count)
        End Function
    End Class

End Namespace
