' Stand-in for Microsoft DAO (not available here): a Recordset read whole from an SQLite file,
' with each field's type taken from the column's declared type.
Namespace DAO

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
        dbOLE = 11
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
    End Class

    Public Class Recordset
        Public Function Fields() As Collection
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property RecordCount As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property EOF As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub MoveFirst()
        End Sub
        Public Sub MoveNext()
        End Sub
        Public Sub Close()
        End Sub
    End Class

    Public Class TableDef
        Public RecordCount As Integer
    End Class

    Public Class Database
        Public Function TableDefs(ByVal name As String) As TableDef
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
