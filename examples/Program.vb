Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' Does the host's part: lays out an install from what src/Install ships, writes the settings
''' file, creates GTGlobal, calls GT.Init, stores one GTransmissionState and reads it back.
''' Usage: GTransmission.Example.exe [repo folder] [install folder]
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        ' Repo defaults to the working directory; the install root defaults to
        ' gtransmission-example under the system temp folder.
        Dim repo As String = If(args.Length > 0, args(0), Directory.GetCurrentDirectory())
        Dim root As String = If(args.Length > 1, args(1), Path.Combine(Path.GetTempPath(), "gtransmission-example"))
        Dim install As String = Path.Combine(repo, "src", "Install")
        ' Wiped first because File.Copy below does not overwrite and would throw on a second run.
        If Directory.Exists(root) Then Directory.Delete(root, True)
        For Each d In {"G7/Message", "Data/INI", "Local/LocalIni", "Local/LOCALDB", "Shared", "Temp", "Drive"}
            Directory.CreateDirectory(Path.Combine(root, d))
        Next
        File.Copy(Path.Combine(install, "Message", "GTransmission.msg"), Path.Combine(root, "G7", "Message", "GTransmission.msg"))
        File.Copy(Path.Combine(install, "LocalIni", "GTransmission.ini"), Path.Combine(root, "Local", "LocalIni", "GTransmission.ini"))
        ' Both database files are SQLite, built by running a script, whatever their extension.
        CreateDatabase(Path.Combine(root, "Local", "LOCALDB", "GTransmission.mdb"), Path.Combine(install, "GTransmission.sql"))
        CreateDatabase(Path.Combine(root, "Local", "GData.db"), Path.Combine(repo, "stubs", "GData.sql"))
        ' Registers DSN GData as SQLServer over the file just built; the [Database] GData=GData
        ' entry below names this section.
        File.WriteAllText(Path.Combine(root, "Local", "Dsn.ini"), "[GData]" & vbLf & "Driver=SQLServer" & vbLf & "Database=" & Path.Combine(root, "Local", "GData.db") & vbLf)
        ' The GBasic stub's GGBasic.Init fails when this season file under GPath is missing.
        File.WriteAllText(Path.Combine(root, "Data", "INI", "GSeason.ini"), "[Season]" & vbLf & "Code=S24" & vbLf)
        Dim settings As String = Path.Combine(root, "g7.ini")
        File.WriteAllText(settings, "[Paths]" & vbLf & "G7Path=" & Path.Combine(root, "G7") & vbLf & "GPath=" & Path.Combine(root, "Data") & vbLf &
                          "GLocalPath=" & Path.Combine(root, "Local") & vbLf & "GSharedPath=" & Path.Combine(root, "Shared") & vbLf &
                          "Temp=" & Path.Combine(root, "Temp") & vbLf & "Drive=" & Path.Combine(root, "Drive") & "/" & vbLf &
                          "[Database]" & vbLf & "GData=GData" & vbLf)
        ' GGBasic.Init and GConfigMail locate the settings through G7INI, so it is set before
        ' GTGlobal is created.
        Environment.SetEnvironmentVariable("G7INI", settings)

        Dim GT = New GTransmission.GTGlobal().GT
        ' On failure GT.Error holds the reason and the process exits with code 1, before anything
        ' is stored.
        If Not GT.Init() Then
            Console.WriteLine("GT.Init failed: " & GT.Error.ToString())
            Environment.Exit(1)
        End If
        Dim state As New GTransmission.GTransmissionState
        state.CashDeskCode.Value = "CD01"
        state.TFunction = GTransmission.GTransmissionModel.ETransmissionDirection.ETDirGD
        state.TransmissionDate.Value = Now
        ' AndAlso runs Update only when AddNew returns False, and the store counts as failed only
        ' when both return False.
        If Not state.AddNew(True) AndAlso Not state.Update(True) Then
            Console.WriteLine("Store failed: " & GT.Error.ToString())
            Environment.Exit(1)
        End If
        Dim found As New GTransmission.GTransmissionState
        ' Reads the record back by the cash desk code and direction just stored.
        If Not GT.FindTransmissionState(state.CashDeskCode, state.TFunction, found) Then
            Console.WriteLine("Not found: " & GT.Error.ToString())
            Environment.Exit(1)
        End If
        Console.WriteLine("Database " & GT.DSN & " (" & GT.BaseType.ToString() & ")")
        Console.WriteLine("TransmissionState " & found.CashDeskCode.Value & " " & found.TFunction.ToString() & " " & found.TransmissionDate.Value.ToString("yyyy-MM-dd HH:mm:ss"))
    End Sub

    Private Sub CreateDatabase(ByVal file As String, ByVal schema As String)
        Using cn As New SqliteConnection("Data Source=" & file)
            cn.Open()
            ' The whole script is one command text, so all its statements run in this single call.
            Using cmd As New SqliteCommand(IO.File.ReadAllText(schema), cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module
