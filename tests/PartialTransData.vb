Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The partial transfers' install, laid out from what ships: the transfer template from
''' src/Install/GImportExport.sql, the accounting and invoicing schemas from stubs/C*.jpa (the ModelDB
''' scripts, and the model and DSN databases built from them), and the DSN switch between a sender
''' and a receiver database.
''' </summary>
Public NotInheritable Class PartialTransData
    Public Shared ReadOnly AccountSchema As String = Path.Combine(TestInstall.RepoRoot, "stubs", "CGaccount.jpa")
    Public Shared ReadOnly InvoiceSchema As String = Path.Combine(TestInstall.RepoRoot, "stubs", "CGinvoicing.jpa")
    Public Shared ReadOnly TransferSchema As String = Path.Combine(TestInstall.RepoRoot, "src", "Install", "GImportExport.sql")

    ''' <summary>Creates an SQLite file from a schema (replaced when it exists); in a .jpa script each GO line ends a statement.</summary>
    Public Shared Sub CreateDb(ByVal file As String, ByVal schemaFile As String)
        If IO.File.Exists(file) Then IO.File.Delete(file)
        TestInstall.RunScript(file, Regex.Replace(IO.File.ReadAllText(schemaFile), "^\s*GO\s*$", ";", RegexOptions.Multiline Or RegexOptions.IgnoreCase))
    End Sub

    ''' <summary>INSERT of one row: Row(db, "T", "Col1", v1, "Col2", v2, ...).</summary>
    Public Shared Sub Row(ByVal db As String, ByVal table As String, ByVal ParamArray colValues() As Object)
        Dim cols As New List(Of String), vals As New List(Of Object)
        For i As Integer = 0 To colValues.Length - 1 Step 2
            cols.Add(CStr(colValues(i)))
            vals.Add(colValues(i + 1))
        Next
        TestInstall.Sql(db, "INSERT INTO " & table & " (" & String.Join(",", cols) & ") VALUES (" &
                        String.Join(",", Enumerable.Range(0, cols.Count).Select(Function(i) "@p" & i)) & ")", vals.ToArray())
    End Sub

    ''' <summary>A date as the databases store it.</summary>
    Public Shared Function SqlDate(ByVal value As Date) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>Lays out the model files under G7Path (modeldb, ModelDB) as the README says.</summary>
    Public Shared Sub Models(ByVal inst As TestInstall)
        Directory.CreateDirectory(inst.P("G7", "ModelDB"))
        Directory.CreateDirectory(inst.P("Data", "WorkTrans"))
        CreateDb(inst.P("G7", "modeldb", "GImportExport.mdb"), TransferSchema)
        CreateDb(inst.P("G7", "modeldb", "Gaccount.mdb"), AccountSchema)
        IO.File.Copy(AccountSchema, inst.P("G7", "ModelDB", "CGaccount.jpa"), True)
        CreateDb(inst.P("G7", "modeldb", "Ginvoicing.mdb"), InvoiceSchema)
        IO.File.Copy(InvoiceSchema, inst.P("G7", "ModelDB", "CGinvoicing.jpa"), True)
    End Sub

    ''' <summary>Points the DSN (an SQL Server DSN, as installed) at another database file.</summary>
    Public Shared Sub UseDsn(ByVal dsnName As String, ByVal file As String)
        Dim dsn As New GBasic.GDsn
        dsn.InitSQLServer(dsnName, file)
        dsn.AddNew(True)
    End Sub

    Public Shared Sub ClearFolder(ByVal folder As String)
        For Each f In Directory.GetFiles(folder) : IO.File.Delete(f) : Next
    End Sub
End Class
