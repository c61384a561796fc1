' Stand-in for the suite's GAccount library (accounting, not available here): the accounting
' database named by [Database] GAccount in the settings file, opened by DSN (an SQL Server DSN
' backed by SQLite).
Namespace GAccount

    Public Class GAGlobal
        Private Shared mGA As GGAccount
        Public Shared ReadOnly Property GA() As GGAccount
            Get
                If mGA Is Nothing Then mGA = New GGAccount
                Return mGA
            End Get
        End Property
    End Class

    Public Class GGAccount
        Inherits GBasic.GMDB

        Public CompanyCode As String = ""

        Public Overloads Function Init(ByVal companyCode As GBasic.GBString) As Boolean
            Me.CompanyCode = companyCode.Value
            Return Init(GBasic.GBGlobal.GB.Setting("Database", "GAccount"))
        End Function
    End Class

End Namespace
