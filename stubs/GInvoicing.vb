' Stand-in for the suite's GInvoicing library (invoicing, not available here): the invoicing
' database named by [Database] GInvoicing in the settings file, opened by DSN (an SQL Server DSN
' backed by SQLite).
Namespace GInvoicing

    Public Class GIGlobal
        Private Shared mGI As GGInvoicing
        Public Shared ReadOnly Property GI() As GGInvoicing
            Get
                If mGI Is Nothing Then mGI = New GGInvoicing
                Return mGI
            End Get
        End Property
    End Class

    Public Class GGInvoicing
        Inherits GBasic.GMDB

        Public CompanyCode As String = ""

        Public Overloads Function Init(ByVal companyCode As GBasic.GBString) As Boolean
            Me.CompanyCode = companyCode.Value
            Return Init(GBasic.GBGlobal.GB.Setting("Database", "GInvoicing"))
        End Function
    End Class

End Namespace
