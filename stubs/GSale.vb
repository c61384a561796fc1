' Stand-in for the suite's GSale library (sales and shifts, not available here). A shift (cash
' state) is an SQLite file at GetFileName, holding its status and its turnover:
'   CashState (InternalRef VARCHAR(50), CreationDate DATETIME, Status INTEGER), one row;
'   Payment (Currency VARCHAR(3), Amount DOUBLE), the takings per currency.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace GSale

    Public Class GDeclaration
        <Flags>
        Public Enum ECashStateStatus
            ECSSNone = 0
            ECSSValidated = 1
            ECSSTaken = 2
        End Enum
    End Class

    Public Class GSLGlobal
        Private Shared mGSL As GGSale
        Public Shared ReadOnly Property GSL() As GGSale
            Get
                If mGSL Is Nothing Then mGSL = New GGSale
                Return mGSL
            End Get
        End Property
    End Class

    Public Class GGSale
        Public SCashState As GSCashState

        Public Function Init() As Boolean
            Return True
        End Function

        ''' <summary>Loads the shift with these keys from its file into SCashState.</summary>
        Public Function GetSCashState(ByVal companyCode As GBasic.GBString, ByVal accountingDate As GBasic.GBDate, ByVal userCode As GBasic.GBString, ByVal cashDeskModelCode As GBasic.GBString, ByVal cashDeskCode As GBasic.GBString, ByVal positionNumber As Integer) As Boolean
            Dim sc As New GSCashState
            sc.CompanyCode.Value = companyCode.Value
            sc.AccountingDate.Value = accountingDate.Value
            sc.UserCode.Value = userCode.Value
            sc.CashDeskModelCode.Value = cashDeskModelCode.Value
            sc.CashDeskCode.Value = cashDeskCode.Value
            sc.PositionNumber = positionNumber
            SCashState = Nothing
            If Not sc.Load() Then Return False
            SCashState = sc
            Return True
        End Function

        Public Function ConnectSCashState(ByVal sc As GSCashState, ByVal accountingDate As GBasic.GBDate) As Boolean
            Return GetSCashState(sc.CompanyCode, accountingDate, sc.UserCode, sc.CashDeskModelCode, sc.CashDeskCode, sc.PositionNumber)
        End Function

        Public Sub DisconnectSCashState()
            SCashState = Nothing
        End Sub

        ''' <summary>The connected shift's takings in the main currency and in the second one.</summary>
        Public Sub CalculateTurnOver(ByVal mainCurrency As Object, ByVal secondCurrency As Object, ByRef turnOver As Double, ByRef other As Double, ByVal flag As Boolean)
            turnOver = 0
            other = 0
            If SCashState Is Nothing Then Exit Sub
            Using cn As SqliteConnection = SCashState.Open()
                turnOver = Sum(cn, CStr(mainCurrency))
                other = Sum(cn, CStr(secondCurrency))
            End Using
        End Sub

        Private Shared Function Sum(ByVal cn As SqliteConnection, ByVal currency As String) As Double
            Using cmd As New SqliteCommand("SELECT COALESCE(SUM(Amount), 0) FROM Payment WHERE Currency = @c", cn)
                cmd.Parameters.AddWithValue("@c", currency)
                Return CDbl(cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>Zips the shift files, each under its path relative to GPath.</summary>
        Public Function ZIPCashState(ByVal coll As GCollectionGSCashState, ByVal zipPath As String, ByVal promptDisk As Boolean, ByVal bBatch As Boolean) As Boolean
            Dim gpath As String = GBasic.GMDB.LocalPath(GBasic.GBGlobal.GB.GPath).TrimEnd(Path.DirectorySeparatorChar)
            Try
                Using zip As ICSharpCode.SharpZipLib.Zip.ZipFile = ICSharpCode.SharpZipLib.Zip.ZipFile.Create(GBasic.GMDB.LocalPath(zipPath))
                    zip.BeginUpdate()
                    For Each sc As GSCashState In coll
                        Dim f As String = GBasic.GMDB.LocalPath(sc.GetFileName())
                        zip.Add(f, f.Substring(gpath.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c))
                    Next
                    zip.CommitUpdate()
                End Using
                Return True
            Catch ex As Exception
                GBasic.GBGlobal.GB.Error.InitWithString(ex.Message, GBasic.GDeclaration.EErrorLevel.ErrorLevelError, "GGSale", "ZIPCashState", zipPath)
                Return False
            End Try
        End Function
    End Class

    Public Class GSCashState
        Public CompanyCode As New GBasic.GBString
        Public CashDeskCode As New GBasic.GBString
        Public UserCode As New GBasic.GBString
        Public CashDeskModelCode As New GBasic.GBString
        Public InternalRef As New GBasic.GBString
        Public AccountingDate As New GBasic.GBDate
        Public CreationDate As New GBasic.GBDate
        Public PositionNumber As Integer
        Public Status As GDeclaration.ECashStateStatus

        Public Function GetFileName() As String
            Return GBasic.GBGlobal.GB.GPath & "\DB\" & CompanyCode.Value & "\" & AccountingDate.DateFormatStringRevDB & "\" & _
                CompanyCode.Value & "-" & UserCode.Value & "-" & CashDeskModelCode.Value & "-" & CashDeskCode.Value & "-" & PositionNumber & ".mdb"
        End Function

        Friend Function Open() As SqliteConnection
            Dim cn As New SqliteConnection("Data Source=" & GBasic.GMDB.LocalPath(GetFileName()) & ";Pooling=False;FailIfMissing=True")
            cn.Open()
            Return cn
        End Function

        ''' <summary>Reads InternalRef, CreationDate and Status from the shift file.</summary>
        Friend Function Load() As Boolean
            Try
                Using cn As SqliteConnection = Open()
                    Using cmd As New SqliteCommand("SELECT InternalRef, CreationDate, Status FROM CashState", cn)
                        Using rd As SqliteDataReader = cmd.ExecuteReader()
                            If Not rd.Read() Then Return False
                            InternalRef.Value = CStr(rd("InternalRef"))
                            CreationDate.Value = CDate(rd("CreationDate"))
                            Status = CType(CInt(rd("Status")), GDeclaration.ECashStateStatus)
                        End Using
                    End Using
                End Using
                Return True
            Catch ex As Exception
                GBasic.GBGlobal.GB.Error.InitWithString(ex.Message, GBasic.GDeclaration.EErrorLevel.ErrorLevelError, "GSCashState", "Load", GetFileName())
                Return False
            End Try
        End Function

        ''' <summary>Writes Status back to the shift file.</summary>
        Public Function Update(ByVal commit As Boolean) As Boolean
            Try
                Using cn As SqliteConnection = Open()
                    Using cmd As New SqliteCommand("UPDATE CashState SET Status = @s", cn)
                        cmd.Parameters.AddWithValue("@s", CInt(Status))
                        Return cmd.ExecuteNonQuery() = 1
                    End Using
                End Using
            Catch ex As Exception
                GBasic.GBGlobal.GB.Error.InitWithString(ex.Message, GBasic.GDeclaration.EErrorLevel.ErrorLevelError, "GSCashState", "Update", GetFileName())
                Return False
            End Try
        End Function
    End Class

    Public Class GCollectionGSCashState
        Implements IEnumerable
        Private mCol As New Collection

        Public Sub Add(ByVal item As GSCashState)
            mCol.Add(item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mCol.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As GSCashState
            Get
                Return CType(mCol.Item(index), GSCashState)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mCol.GetEnumerator()
        End Function
    End Class

End Namespace
