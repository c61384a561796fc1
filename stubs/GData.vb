' Stand-in for the suite's GData library (general data, not available here): the GData database
' named by [Database] GData in the settings file, opened by DSN. Tables: CashDesk, Transmission,
' Company (FTP settings) and DataInfo (LastUpdateDate).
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
        Public MainCurrency As String = ""
        Public SecondCurrency As String = ""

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

        ''' <summary>The date in the DataInfo table; the null date when it is empty or the database is closed.</summary>
        Public ReadOnly Property LastUpdateDate As GBasic.GBDate
            Get
                Dim d As New GBasic.GBDate, rs As GBasic.GMDBResultSet = Nothing, n As Integer
                If DB IsNot Nothing AndAlso DB.ExecuteQueryWithResult("SELECT LastUpdateDate FROM DataInfo", rs, n) AndAlso n > 0 Then
                    d.SQLToVB(rs.rdoColumns("LastUpdateDate").Value)
                Else
                    d.SetDateTimeNull()
                End If
                Return d
            End Get
        End Property

        Public Function FindCashDesk(ByVal companyCode As GBasic.GBString, ByVal cashDeskCode As GBasic.GBString, ByRef cd As GCashDesk) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class GCashDesk
        Public Code As New GBasic.GBString
        Public CompanyCode As New GBasic.GBString
        Public Label As New GBasic.GBString
        Public NetworkPath As New GBasic.GBString
        Public UseFtp As Boolean

        Public Function FindMaster(ByRef master As GCashDesk, ByVal direction As GDeclaration.ETransmissionDirection) As Boolean
            Throw New NotImplementedException()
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
