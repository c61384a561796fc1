' Stand-in for Microsoft DAO (not available here): a Recordset read whole from an SQLite file,
' with each field's type taken from the column's declared type.
Namespace DAO

    ''' <summary>
    ''' Unlike DAO, this enum lacks dbCurrency (5), so FromDeclared types MONEY and CURRENCY columns
    ''' as dbDecimal.
    ''' </summary>
    Public Enum DataTypeEnum
        dbBoolean = 1
        dbByte = 2
        dbInteger = 3
        dbLong = 4
        dbSingle = 6
        dbDouble = 7
        dbDate = 8
        dbBinary = 9
        dbText = 10
        dbLongBinary = 11
        dbMemo = 12
        dbGUID = 15
        dbBigInt = 16
        dbVarBinary = 17
        dbChar = 18
        dbNumeric = 19
        dbDecimal = 20
        dbTime = 22
        dbTimeStamp = 23
    End Enum

    Public Class DBEngine
    End Class

    Public Class Field
        Public Name As String
        Public Type As DataTypeEnum
        Public Value As Object

        ''' <summary>The DAO type of an SQLite declared type (Jet and SQL Server names).</summary>
        Friend Shared Function FromDeclared(ByVal declared As String) As DataTypeEnum
            Dim t As String = If(declared, "").ToUpperInvariant()
            If t.Contains("LONGTEXT") OrElse t.Contains("MEMO") OrElse t.Contains("NTEXT") Then Return DataTypeEnum.dbMemo
            If t.Contains("BIT") OrElse t.Contains("BOOL") OrElse t.Contains("YESNO") Then Return DataTypeEnum.dbBoolean
            If t.Contains("DATE") OrElse t.Contains("TIME") Then Return DataTypeEnum.dbDate
            If t.Contains("BYTE") OrElse t.Contains("TINYINT") Then Return DataTypeEnum.dbByte
            If t.Contains("SMALLINT") Then Return DataTypeEnum.dbInteger
            If t.Contains("BIGINT") Then Return DataTypeEnum.dbBigInt
            If t.Contains("INT") OrElse t.Contains("LONG") OrElse t.Contains("COUNTER") Then Return DataTypeEnum.dbLong
            If t.Contains("REAL") OrElse t.Contains("FLOAT") OrElse t.Contains("DOUBLE") Then Return DataTypeEnum.dbDouble
            If t.Contains("DEC") OrElse t.Contains("NUM") OrElse t.Contains("MONEY") OrElse t.Contains("CURRENCY") Then Return DataTypeEnum.dbDecimal
            If t.Contains("GUID") OrElse t.Contains("UNIQUEIDENTIFIER") Then Return DataTypeEnum.dbGUID
            If t.Contains("BLOB") OrElse t.Contains("BINARY") OrElse t.Contains("IMAGE") OrElse t.Contains("OLE") Then Return DataTypeEnum.dbLongBinary
            Return DataTypeEnum.dbText
        End Function
    End Class

    Public Class Recordset
        Private ReadOnly mNames As List(Of String)
        Private ReadOnly mTypes As List(Of DataTypeEnum)
        Private ReadOnly mRows As List(Of Object())
        Private mPos As Integer

        Friend Sub New(ByVal names As List(Of String), ByVal declaredTypes As List(Of String), ByVal rows As List(Of Object()))
            mNames = names
            mTypes = declaredTypes.ConvertAll(Function(t) Field.FromDeclared(t))
            mRows = rows
        End Sub

        ''' <summary>The fields of the current row, keyed by name.</summary>
        Public Function Fields() As Collection
            Dim c As New Collection
            For i As Integer = 0 To mNames.Count - 1
                ' At EOF fields read DBNull and MoveNext stays put; DAO raises a no-current-record
                ' error.
                c.Add(New Field With {.Name = mNames(i), .Type = mTypes(i), .Value = If(EOF, DBNull.Value, mRows(mPos)(i))}, mNames(i))
            Next
            Return c
        End Function
        Public ReadOnly Property RecordCount As Integer
            Get
                ' The full row count at once; a DAO dynaset or snapshot counts only the rows
                ' visited until MoveLast.
                Return mRows.Count
            End Get
        End Property
        Public ReadOnly Property EOF As Boolean
            Get
                Return mPos >= mRows.Count
            End Get
        End Property
        Public Sub MoveFirst()
            mPos = 0
        End Sub
        Public Sub MoveNext()
            If mPos < mRows.Count Then mPos += 1
        End Sub
        Public Sub Close()
        End Sub
    End Class

    Public Class TableDef
        Public RecordCount As Integer
    End Class

    Public Class Database
        Private ReadOnly mDB As GBasic.GMDB

        Friend Sub New(ByVal db As GBasic.GMDB)
            mDB = db
        End Sub

        Public Function TableDefs(ByVal name As String) As TableDef
            Dim rs As GBasic.GMDBResultSet = Nothing
            Dim def As New TableDef
            ' A missing table gives RecordCount 0 here; DAO's TableDefs raises an error for an
            ' unknown name.
            If mDB.ExecuteQueryWithResultNoNbr("SELECT COUNT(*) FROM " & name, rs) Then def.RecordCount = CInt(rs.Rows(0)(0))
            Return def
        End Function
    End Class

End Namespace
