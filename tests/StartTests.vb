Imports System.IO
Imports Xunit

''' <summary>
''' Checks that the transmission module's one-time Init builds season-specific database and settings
''' copies, that a saved transmission state survives a disconnect and reconnect, and that Init names
''' each missing settings file in turn. The first test uses the shared install from
''' TestInstall.Current. The failure test runs FreshStart inside a new AppDomain through
''' TestInstall.Elsewhere, so Init starts from scratch there. FreshStart sets G7INI before it
''' constructs GTGlobal and calls Init.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub InitCreatesTheSeasonDatabaseAndARecordIsFoundAgain()
        Dim inst = TestInstall.Current
        Dim GT = TestInstall.GT
        ' TestInstall writes both files without a season folder, so these paths show that Init
        ' placed copies under the S24 folder.
        Assert.True(File.Exists(inst.P("Local", "LOCALDB", TestInstall.Season, "GTransmission.mdb")))
        Assert.True(File.Exists(inst.P("Local", "LocalIni", TestInstall.Season, "GTransmission.ini")))
        Assert.Equal(GBasic.GDeclaration.EDBDriverType.EDBDTAccess, GT.BaseType)
        Assert.Equal("GTransmission" & TestInstall.Season, GT.DSN)

        Dim ts As New GTransmission.GTransmissionState
        ts.CashDeskCode.Value = "START"
        ts.TFunction = GTransmission.GTransmissionModel.ETransmissionDirection.ETDirGD
        ts.TransmissionDate.Value = #2024-03-01 10:20:30#
        Assert.True(ts.AddNew(True))

        ' After the disconnect, finding the row again shows that AddNew wrote it to the database
        ' file.
        GT.DisconnectDB()
        Assert.Equal(GBasic.GDeclaration.EDBDriverType.DriverNULL, GT.BaseType)
        Assert.True(GT.ConnectDB())
        Dim found As New GTransmission.GTransmissionState
        ' The lookup key is the cash desk code plus the direction.
        Assert.True(GT.FindTransmissionState(ts.CashDeskCode, ts.TFunction, found))
        Assert.Equal(#2024-03-01 10:20:30#, found.TransmissionDate.Value)
        Assert.Equal(inst.P("Data") & "\Worktrans", GT.GetLocalWorkTrans())
    End Sub

    ''' <summary>Runs GT.Init in a fresh AppDomain, where GT and InitOK are new.</summary>
    Public Class FreshStart
        Inherits MarshalByRefObject
        Public Function Init(ByVal settingsFile As String) As String
            Environment.SetEnvironmentVariable("G7INI", settingsFile)
            Dim GT = New GTransmission.GTGlobal().GT
            ' An empty string means success; otherwise the error text comes back as a plain string
            ' across the domain boundary.
            If GT.Init() Then Return ""
            Return GT.Error.ToString()
        End Function

        ''' <summary>A failed Init, then the missing GTransmission.ini put in place and Init again; the DSN it opened.</summary>
        Public Function InitAgain(ByVal settingsFile As String, ByVal iniFile As String) As String
            ' A success here is returned as text, so the outer assertion fails on the comparison.
            If Init(settingsFile) = "" Then Return "first Init did not fail"
            File.Copy(Path.Combine(TestInstall.RepoRoot, "src", "Install", "LocalIni", "GTransmission.ini"), iniFile)
            ' A new GTGlobal is used in the same domain, showing that an earlier failed Init does
            ' not block a later one.
            Dim GT = New GTransmission.GTGlobal().GT
            If Not GT.Init() Then Return GT.Error.ToString()
            Return GT.DSN
        End Function
    End Class

    Private Shared Function InitElsewhere(ByVal settingsFile As String) As String
        Return TestInstall.Elsewhere(Function(fs As FreshStart) fs.Init(settingsFile))
    End Function

    <Fact>
    Public Sub InitFailsWhenTheSettingsFileGSeasonIniOrGTransmissionIniIsMissing()
        Dim msg = InitElsewhere(Path.Combine(Path.GetTempPath(), "no-such-settings.ini"))
        Assert.Contains("settings file", msg)

        ' Built with an empty season code and without the local GTransmission.ini.
        Dim noIni As New TestInstall("", False)
        File.Move(noIni.P("Data", "INI", "GSeason.ini"), noIni.P("Data", "INI", "GSeason.old"))
        msg = InitElsewhere(noIni.SettingsFile)
        Assert.Contains("GSeason.ini", msg)

        ' With GSeason.ini restored, GTransmission.ini is the only file still missing.
        File.Move(noIni.P("Data", "INI", "GSeason.old"), noIni.P("Data", "INI", "GSeason.ini"))
        msg = InitElsewhere(noIni.SettingsFile)
        Assert.Contains("GTransmission.ini", msg)
        ' The expected DSN has no suffix because the season code is empty.
        Assert.Equal("GTransmission", TestInstall.Elsewhere(Function(fs As FreshStart) fs.InitAgain(noIni.SettingsFile, noIni.P("Local", "LocalIni", "GTransmission.ini"))))
    End Sub
End Class
