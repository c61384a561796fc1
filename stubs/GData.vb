' Stand-in for the suite's GData library (general data, not available here): the GData database
' named by [Database] GData in the settings file, opened by DSN. Tables: CashDesk, Transmission,
' Company (FTP settings), DataInfo (LastUpdateDate) and Currency (Rank 1 main, 2 second).
Imports Mono.Data.Sqlite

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

        Public ReadOnly Property LastUpdateDate As GBasic.GBDate
            Get
                Throw New NotImplementedException()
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

        ''' <summary>The stand-in's own reads: parameters @p0, @p1, ... on the GData file.</summary>
        Friend Function Query(ByVal sql As String, ByRef rs As GBasic.GMDBResultSet, ByVal ParamArray args() As Object) As Boolean
            Try
                Using cn As New SqliteConnection("Data Source=" & GBasic.GMDB.LocalPath(DB.FileName) & ";Pooling=False;FailIfMissing=True")
                    cn.Open()
                    Using cmd As New SqliteCommand(sql, cn)
                        For i As Integer = 0 To args.Length - 1
                            cmd.Parameters.AddWithValue("@p" & i, args(i))
                        Next
                        Using rd As SqliteDataReader = cmd.ExecuteReader()
                            rs = New GBasic.GMDBResultSet(rd)
                        End Using
                    End Using
                End Using
                Return True
            Catch ex As Exception
                GBasic.GBGlobal.GB.Error.InitWithString(ex.Message, GBasic.GDeclaration.EErrorLevel.ErrorLevelError, "GGData", "Query", sql)
                Return False
            End Try
        End Function

        Private Function CurrencyOfRank(ByVal rank As Integer) As String
            Dim rs As GBasic.GMDBResultSet = Nothing
            If Not Query("SELECT Code FROM Currency WHERE Rank = @p0", rs, rank) OrElse rs.EOF Then Return ""
            Return CStr(rs.rdoColumns("Code").Value)
        End Function

        Public Function FindCashDesk(ByVal companyCode As GBasic.GBString, ByVal cashDeskCode As GBasic.GBString, ByRef cd As GCashDesk) As Boolean
            Dim rs As GBasic.GMDBResultSet = Nothing
            If Not Query("SELECT CompanyCode, Code, Label, NetworkPath, UseFtp FROM CashDesk WHERE CompanyCode = @p0 AND Code = @p1", rs, companyCode.Value, cashDeskCode.Value) OrElse rs.EOF Then Return False
            If cd Is Nothing Then cd = New GCashDesk
            cd.CompanyCode.SQLToVB(rs.rdoColumns("CompanyCode").Value)
            cd.Code.SQLToVB(rs.rdoColumns("Code").Value)
            cd.Label.SQLToVB(rs.rdoColumns("Label").Value)
            cd.NetworkPath.SQLToVB(rs.rdoColumns("NetworkPath").Value)
            cd.UseFtp = CBool(rs.rdoColumns("UseFtp").Value)
            Return True
        End Function
    End Class

    Public Class GCashDesk
        Public Code As New GBasic.GBString
        Public CompanyCode As New GBasic.GBString
        Public Label As New GBasic.GBString
        Public NetworkPath As New GBasic.GBString
        Public UseFtp As Boolean

        ''' <summary>The cash desk that the Transmission row of this direction names as master.</summary>
        Public Function FindMaster(ByRef master As GCashDesk, ByVal direction As GDeclaration.ETransmissionDirection) As Boolean
            Dim rs As GBasic.GMDBResultSet = Nothing
            If Not GDGlobal.GD.Query("SELECT Master_CompanyCode, Master_Code FROM Transmission WHERE CompanyCode = @p0 AND Code = @p1 AND TFunction = @p2", rs, CompanyCode.Value, Code.Value, CInt(direction)) OrElse rs.EOF Then Return False
            Dim mc As New GBasic.GBString, mk As New GBasic.GBString
            mc.SQLToVB(rs.rdoColumns("Master_CompanyCode").Value)
            mk.SQLToVB(rs.rdoColumns("Master_Code").Value)
            Return GDGlobal.GD.FindCashDesk(mc, mk, master)
        End Function
    End Class

    Public Class GCompany
        Public FtpEnabled As Boolean
        Public FtpHost As String = ""
        Public FtpUser As String = ""
        Public FtpPassword As String = ""
    End Class

    Public Class GDataProxy
        Public Shared Function GetCashDesk(ByVal companyCode As GBasic.GBString, ByVal cashDeskCode As GBasic.GBString) As GCashDesk
            Throw New NotImplementedException()
        End Function

        Public Shared Function GetCompany(ByVal companyCode As GBasic.GBString) As GCompany
            Throw New NotImplementedException()
        End Function

        Public Shared Function GetCentral(ByVal companyCode As String) As GCashDesk
            Throw New NotImplementedException()
        End Function

        Public Shared Function ExecuteQueryWithResult(ByVal sql As String, ByRef rs As GBasic.GMDBResultSet, ByRef count As Integer) As Boolean
            Return GDGlobal.GD.DB.ExecuteQueryWithResult(sql, rs, count)
        End Function
    End Class

End Namespace
