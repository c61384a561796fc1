' Stand-in for the suite's GSale library (sales and shifts, not available here). A shift (cash
' state) is an SQLite file at GetFileName, holding its status and its turnover.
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

        Public Function GetSCashState(ByVal companyCode As GBasic.GBString, ByVal accountingDate As GBasic.GBDate, ByVal userCode As GBasic.GBString, ByVal cashDeskModelCode As GBasic.GBString, ByVal cashDeskCode As GBasic.GBString, ByVal positionNumber As Integer) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function ConnectSCashState(ByVal sc As GSCashState, ByVal accountingDate As GBasic.GBDate) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub DisconnectSCashState()
        End Sub

        Public Sub CalculateTurnOver(ByVal mainCurrency As Object, ByVal secondCurrency As Object, ByRef turnOver As Double, ByRef other As Double, ByVal flag As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Function ZIPCashState(ByVal coll As GCollectionGSCashState, ByVal zipPath As String, ByVal promptDisk As Boolean, ByVal bBatch As Boolean) As Boolean
            Throw New NotImplementedException()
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
            Throw New NotImplementedException()
        End Function

        Public Function Update(ByVal commit As Boolean) As Boolean
            Throw New NotImplementedException()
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
