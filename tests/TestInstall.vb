Imports System.IO
Imports Mono.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays out an install in a temp folder (settings file, folders, databases from the shipped
''' schema) and points G7INI at it. GT.Init runs once per process, so every test shares the one
''' install that Current makes.
''' </summary>
Public Class TestInstall
    Public ReadOnly Root As String
    Public ReadOnly SettingsFile As String
    Public Const Season As String = "S24"
    Public Shared ReadOnly RepoRoot As String = FindRepoRoot()

    Private Shared mCurrent As TestInstall
    Private Shared mGT As GTransmission.GGTransmission

    ''' <summary>The shared install, with GT.Init done.</summary>
    Public Shared ReadOnly Property Current As TestInstall
        Get
            If mCurrent Is Nothing Then
                mCurrent = New TestInstall(Season, True)
                Environment.SetEnvironmentVariable("G7INI", mCurrent.SettingsFile)
                mGT = New GTransmission.GTGlobal().GT
                If Not mGT.Init() Then Throw New Exception("GT.Init failed: " & mGT.Error.ToString())
            End If
            Return mCurrent
        End Get
    End Property

    Public Shared ReadOnly Property GT As GTransmission.GGTransmission
        Get
            Dim i = Current
            Return mGT
        End Get
    End Property

    Private Shared Function FindRepoRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(d, "src", "Install"))
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return d
    End Function

    Public Function P(ByVal ParamArray parts() As String) As String
        Return Path.Combine({Root}.Concat(parts).ToArray())
    End Function

    Public Sub New(ByVal seasonCode As String, ByVal withLocalIni As Boolean)
        Root = Path.Combine(Path.GetTempPath(), "gtinst-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        For Each d In {"G7/Message", "G7/Model/DataTransfer", "G7/Model/PartialDataTransfer", "G7/modeldb", "Data/INI", "Local/LocalIni", "Local/LOCALDB", "Shared", "Temp", "Drive"}
            Directory.CreateDirectory(P(d))
        Next
        Dim inst As String = Path.Combine(RepoRoot, "src", "Install")
        File.Copy(Path.Combine(inst, "Message", "GTransmission.msg"), P("G7", "Message", "GTransmission.msg"))
        If withLocalIni Then File.Copy(Path.Combine(inst, "LocalIni", "GTransmission.ini"), P("Local", "LocalIni", "GTransmission.ini"))
        RunScript(P("Local", "LOCALDB", "GTransmission.mdb"), File.ReadAllText(Path.Combine(inst, "GTransmission.sql")))
        RunScript(P("Local", "GData.db"), File.ReadAllText(Path.Combine(RepoRoot, "stubs", "GData.sql")))
        File.WriteAllText(P("Local", "Dsn.ini"), "[GData]" & vbLf & "Driver=SQLServer" & vbLf & "Database=" & P("Local", "GData.db") & vbLf)
        File.WriteAllText(P("Data", "INI", "GSeason.ini"), "[Season]" & vbLf & "Code=" & seasonCode & vbLf)
        SettingsFile = P("g7.ini")
        File.WriteAllText(SettingsFile, String.Join(vbLf, {
            "[Paths]", "G7Path=" & P("G7"), "GPath=" & P("Data"), "GLocalPath=" & P("Local"), "GSharedPath=" & P("Shared"),
            "Temp=" & P("Temp"), "Drive=" & P("Drive") & "/",
            "[Database]", "GData=GData", "GAccount=GAccount", "GInvoicing=GInvoicing", "GGClient=GGClient",
            "[Mail]", "Sender=desk@example.test", "SmtpServer=127.0.0.1", "SmtpPort=2525"}) & vbLf)
    End Sub

    ''' <summary>
    ''' Creates a T in a fresh AppDomain, where GT and InitOK are new (another site), and hands it to
    ''' use; G7INI is restored afterwards.
    ''' </summary>
    Public Shared Function Elsewhere(Of T As MarshalByRefObject, R)(ByVal use As Func(Of T, R)) As R
        Dim saved = Environment.GetEnvironmentVariable("G7INI")
        Dim dom = AppDomain.CreateDomain("fresh", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Return use(CType(dom.CreateInstanceAndUnwrap(GetType(T).Assembly.FullName, GetType(T).FullName), T))
        Finally
            AppDomain.Unload(dom)
            Environment.SetEnvironmentVariable("G7INI", saved)
        End Try
    End Function

    ''' <summary>Sets or clears a file's immutable attribute (chattr), which even root cannot delete past.</summary>
    Public Shared Sub Immutable(ByVal file As String, ByVal locked As Boolean)
        Using p = Process.Start(New ProcessStartInfo("chattr", If(locked, "+i ", "-i ") & """" & file & """") With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>Runs a script of statements separated by ";" on an SQLite file (created if missing).</summary>
    Public Shared Sub RunScript(ByVal dbFile As String, ByVal script As String)
        Using cn As New SqliteConnection("Data Source=" & dbFile & ";Pooling=False")
            cn.Open()
            Using cmd As New SqliteCommand(script, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Runs one statement with parameters @p0, @p1, ...; returns the first column of the first row.</summary>
    Public Shared Function Sql(ByVal dbFile As String, ByVal statement As String, ByVal ParamArray args() As Object) As Object
        Using cn As New SqliteConnection("Data Source=" & dbFile & ";Pooling=False")
            cn.Open()
            Using cmd As New SqliteCommand(statement, cn)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Function GData(ByVal statement As String, ByVal ParamArray args() As Object) As Object
        Return Sql(P("Local", "GData.db"), statement, args)
    End Function

    Public Function Trans(ByVal statement As String, ByVal ParamArray args() As Object) As Object
        Return Sql(P("Local", "LOCALDB", Season, "GTransmission.mdb"), statement, args)
    End Function
End Class
