' Stand-in for the suite's GGCLient library (client database, not available here): the database
' named by [Database] GGClient in the settings file, opened by DSN.
Namespace GGCLient

    Public Class GGCGlobal
        Private Shared mGGC As GGClient
        Public Shared ReadOnly Property GGC() As GGClient
            Get
                If mGGC Is Nothing Then mGGC = New GGClient
                Return mGGC
            End Get
        End Property
    End Class

    Public Class GGClient
        Private mDB As GBasic.GMDB

        Public ReadOnly Property BaseType As GBasic.GDeclaration.EDBDriverType
            Get
                Return If(mDB Is Nothing, GBasic.GDeclaration.EDBDriverType.DriverNULL, mDB.BaseType)
            End Get
        End Property

        Public Function ConnectDB() As Boolean
            Dim dsn As String = GBasic.GBGlobal.GB.Setting("Database", "GGClient")
            If dsn = "" Then Return False
            mDB = New GBasic.GMDB
            Return mDB.Init(dsn)
        End Function

        Public Sub DisconnectDB()
            If mDB IsNot Nothing Then mDB.Dispose()
        End Sub
    End Class

End Namespace
