' Stand-in for the suite's GBasic library (not available here): settings, errors, messages, ini
' files, value holders, the DSN registry, databases over SQLite (Mono.Data.Sqlite), logs, file
' helpers, zip (SharpZipLib) and FTP (FtpWebRequest). Only the members that GTransmission calls.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace GBasic

    Public Class GDeclaration
        Public Enum EErrorLevel
            ENoError = 0
            ErrorCommentary = 1
            ErrorLevelFunctional = 2
            ErrorLevelWarning = 3
            EImportant = 4
            ErrorLevelError = 5
            EError = 6
        End Enum

        Public Enum EDBDriverType
            DriverNULL = 0
            EDBDTAccess = 1
            EDBDTSQLServer = 2
            DriverADO = 3
        End Enum
    End Class

    Public Class GBGlobal
        Private Shared mGB As GGBasic
        Public Shared ReadOnly Property GB() As GGBasic
            Get
                If mGB Is Nothing Then mGB = New GGBasic
                Return mGB
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The environment: roots and season read from the settings file named by G7INI.
    ''' </summary>
    Public Class GGBasic
        Public Const SettingsVariable As String = "G7INI"

        Public Enum EInitMessages
            MsgErrorReadConfig
            MsgErrorInitModule
        End Enum

        Public ReadOnly [Error] As New GError
        Public ReadOnly FSystem As New GFSystem
        Public ReadOnly SQLConverter As New GSQLConverter
        Public Settings As GConfig
        Public G7Path As String = ""
        Public GPath As String = ""
        Public GLocalPath As String = ""
        Public Temp As String = ""
        Public Drive As String = ""
        Public ActiveSeasonCode As String = ""
        Public UserName As String = ""
        Public Password As String = ""

        Public Shared Function MessageForInit(ByVal msg As EInitMessages) As String
            Select Case msg
                Case EInitMessages.MsgErrorReadConfig : Return "Cannot read"
                Case Else : Return "Cannot initialise"
            End Select
        End Function

        ''' <summary>Reads the settings file; False with Error set when it is missing or unreadable.</summary>
        Public Function Init(ByVal bInteractive As Boolean, ByVal s1 As String, ByVal s2 As String) As Boolean
            Dim path As String = Environment.GetEnvironmentVariable(SettingsVariable)
            Settings = New GConfig
            If String.IsNullOrEmpty(path) OrElse Not Settings.Init(path) Then
                ErrorInitMessage(MessageForInit(EInitMessages.MsgErrorReadConfig) & " settings file " & SettingsVariable & "=" & path, "GGBasic", "Init", "")
                Return False
            End If
            Settings.ReadString("Paths", "G7Path", "", G7Path)
            Settings.ReadString("Paths", "GPath", "", GPath)
            Settings.ReadString("Paths", "GLocalPath", "", GLocalPath)
            Settings.ReadString("Paths", "Temp", "", Temp)
            Settings.ReadString("Paths", "Drive", "", Drive)
            Dim season As New GConfig, seasonFile As String = ConcatDirectoryFile(GPath, "INI\GSeason.ini")
            If Not season.Init(seasonFile) Then
                ErrorInitMessage(MessageForInit(EInitMessages.MsgErrorReadConfig) & " season file " & seasonFile, "GGBasic", "Init", "")
                Return False
            End If
            season.ReadString("Season", "Code", "", ActiveSeasonCode)
            Settings.ReadString("Database", "UserName", "", UserName)
            Settings.ReadString("Database", "Password", "", Password)
            Return True
        End Function

        Public Function Setting(ByVal section As String, ByVal key As String) As String
            Dim v As String = ""
            If Settings IsNot Nothing Then Settings.ReadString(section, key, "", v)
            Return v
        End Function

        Public Sub ErrorInitMessage(ByVal msg As String, ByVal className As String, ByVal method As String, ByVal info As String)
            [Error].InitWithString(msg, GDeclaration.EErrorLevel.ErrorLevelError, className, method, info)
        End Sub

        Public Function FileIsAccessible(ByVal path As String) As Boolean
            If File.Exists(path) Then Return True
            [Error].InitWithString("File not found", GDeclaration.EErrorLevel.ErrorLevelError, "GGBasic", "FileIsAccessible", path)
            Return False
        End Function

        Public Function DirIsAccessible(ByVal path As String, Optional ByVal bMessage As Boolean = False) As Boolean
            Return Directory.Exists(path)
        End Function

        Public Function MakePath(ByVal path As String, Optional ByVal bMessage As Boolean = False) As Boolean
            Try
                Directory.CreateDirectory(path)
                Return True
            Catch ex As Exception
                [Error].InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GGBasic", "MakePath", path)
                Return False
            End Try
        End Function

        ''' <summary>The root must exist; dest (a full path, or one under root) is created when missing.</summary>
        Public Function IsDestinationOK(ByVal root As String, ByVal dest As String) As Boolean
            If root <> "" AndAlso Not DirIsAccessible(root) Then
                [Error].InitWithString("Folder not found", GDeclaration.EErrorLevel.ErrorLevelError, "GGBasic", "IsDestinationOK", root)
                Return False
            End If
            Return MakePath(If(Path.IsPathRooted(dest), dest, ConcatDirectoryFile(root, dest)))
        End Function

        Public Function ConcatDirectoryFile(ByVal dir As String, ByVal file As String) As String
            If dir = "" Then Return file
            If file = "" Then Return dir
            Return dir.TrimEnd("\"c) & "\" & file.TrimStart("\"c)
        End Function

        Public Sub AnalyzePath(ByVal fullPath As String, ByRef folder As String, ByRef file As String)
            Dim k As Integer = fullPath.LastIndexOf("\"c)
            If k < 0 Then
                folder = ""
                file = fullPath
            Else
                folder = fullPath.Substring(0, k)
                file = fullPath.Substring(k + 1)
            End If
        End Sub

        Public Function CopyFile(ByVal src As String, ByVal dest As String, ByVal overwrite As Boolean) As Boolean
            Try
                File.Copy(src, dest, overwrite)
                Return True
            Catch ex As Exception
                [Error].InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GGBasic", "CopyFile", src)
                Return False
            End Try
        End Function

        Public Function DeleteAllDirectory(ByVal path As String) As Boolean
            Try
                If Directory.Exists(path) Then
                    For Each f As String In Directory.GetFiles(path) : File.Delete(f) : Next
                    For Each d As String In Directory.GetDirectories(path) : Directory.Delete(d, True) : Next
                End If
                Return True
            Catch ex As Exception
                [Error].InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GGBasic", "DeleteAllDirectory", path)
                Return False
            End Try
        End Function

        ''' <summary>SQLite's VACUUM stands for the Jet compaction.</summary>
        Public Function CompactDatabase(ByVal path As String) As Boolean
            Try
                Using cn As New SqliteConnection("Data Source=" & GMDB.LocalPath(path))
                    cn.Open()
                    Using cmd As New SqliteCommand("VACUUM", cn) : cmd.ExecuteNonQuery() : End Using
                End Using
                SqliteConnection.ClearAllPools()
                Return True
            Catch ex As Exception
                [Error].InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GGBasic", "CompactDatabase", path)
                Return False
            End Try
        End Function

        ''' <summary>Zips the files (SharpZipLib), each entry named by its path below baseDir.</summary>
        Public Function ZIPFiles(ByVal baseDir As String, ByVal files As GCollectionString, ByVal destFile As String, ByVal multiVolume As Boolean, ByVal b1 As Boolean, ByVal b2 As Boolean) As Boolean
            Try
                Dim root As String = GMDB.LocalPath(baseDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                Using zs As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(GMDB.LocalPath(destFile)))
                    For Each f As String In files
                        Dim full As String = GMDB.LocalPath(f)
                        Dim name As String = If(full.StartsWith(root), full.Substring(root.Length), Path.GetFileName(full))
                        zs.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(name.Replace(Path.DirectorySeparatorChar, "/"c)) With {.DateTime = File.GetLastWriteTime(full)})
                        Using fs As FileStream = File.OpenRead(full) : fs.CopyTo(zs) : End Using
                    Next
                End Using
                Return True
            Catch ex As Exception
                [Error].InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GGBasic", "ZIPFiles", destFile)
                Return False
            End Try
        End Function

        ''' <summary>Extracts the entries matching mask below destRoot, keeping their folders; outDir = destRoot.</summary>
        Public Function UnZIPInTemp(ByVal zipFile As String, ByVal destRoot As String, ByVal mask As String, ByVal b1 As Boolean, ByRef outDir As String, ByVal b2 As Boolean) As Boolean
            Try
                Using zf As New ICSharpCode.SharpZipLib.Zip.ZipFile(GMDB.LocalPath(zipFile))
                    For Each e As ICSharpCode.SharpZipLib.Zip.ZipEntry In zf
                        If Not e.IsFile OrElse (mask <> "*.*" AndAlso Not Path.GetFileName(e.Name) Like mask) Then Continue For
                        Dim dest As String = Path.Combine(GMDB.LocalPath(destRoot), e.Name.Replace("/"c, Path.DirectorySeparatorChar))
                        Directory.CreateDirectory(Path.GetDirectoryName(dest))
                        Using s As Stream = zf.GetInputStream(e), fs As FileStream = File.Create(dest) : s.CopyTo(fs) : End Using
                    Next
                End Using
                outDir = destRoot
                Return True
            Catch ex As Exception
                [Error].InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GGBasic", "UnZIPInTemp", zipFile)
                Return False
            End Try
        End Function
    End Class

    Public Class GFSystem
        Public Sub Sleep(ByVal ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub
        Public Function GetTempDir() As String
            Return Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar)
        End Function
    End Class

    Public Class GSQLConverter
        ''' <summary>The expression converted to an integer, in the driver's dialect.</summary>
        Public Function GCInt(ByVal baseType As GDeclaration.EDBDriverType, ByVal expr As String) As String
            If baseType = GDeclaration.EDBDriverType.EDBDTAccess Then Return "CInt(" & expr & ")"
            Return "CAST(" & expr & " AS int)"
        End Function
    End Class

    ''' <summary>The current error: catalogue text (domain, label) or literal text, plus context.</summary>
    Public Class GError
        Public Property Message As String = ""
        Public Property Level As GDeclaration.EErrorLevel
        Public Property [Class] As String = ""
        Public Property Method As String = ""
        Public Property Info As String = ""
        Public Property Description As String = ""
        Public Property Number As Integer
        Public Property Domain As Integer
        Public Property Label As Integer

        Public Sub Init(ByVal msg As GMMessage, ByVal domain As Integer, ByVal label As Integer, Optional ByVal level As GDeclaration.EErrorLevel = GDeclaration.EErrorLevel.ErrorLevelError, Optional ByVal className As String = "", Optional ByVal method As String = "", Optional ByVal info As String = "", Optional ByVal description As String = "", Optional ByVal number As Integer = 0, Optional ByVal extra As String = "")
            Dim text As String = Nothing
            If msg IsNot Nothing Then text = msg.FindMessage(domain, label)
            If String.IsNullOrEmpty(text) Then text = "Error " & domain & "." & label
            InitWithString(text, level, className, method, info, description, number, extra)
            Me.Domain = domain
            Me.Label = label
        End Sub

        Public Sub InitWithString(ByVal message As String, Optional ByVal level As GDeclaration.EErrorLevel = GDeclaration.EErrorLevel.ErrorLevelError, Optional ByVal className As String = "", Optional ByVal method As String = "", Optional ByVal info As String = "", Optional ByVal description As String = "", Optional ByVal number As Integer = 0, Optional ByVal extra As String = "")
            Me.Message = message
            Me.Level = level
            Me.Class = className
            Me.Method = method
            Me.Info = info
            Me.Description = description
            Me.Number = number
            Me.Domain = 0
            Me.Label = 0
        End Sub

        Public Sub InitWithStringAndLog(ByVal level As GBasicCS.TraceLevel, ByVal message As String, ByVal className As String, ByVal method As String)
            InitWithString(message, GDeclaration.EErrorLevel.ErrorLevelError, className, method)
            GBasicCS.GTrace.GetTrace(GBasicCS.TraceSourceEnum.GBasic, True).Print(level, className & "." & method & ": " & message)
        End Sub

        Public Overrides Function ToString() As String
            Dim s As String = Message
            If Info <> "" Then s &= " (" & Info & ")"
            If Description <> "" Then s &= " " & Description
            If [Class] <> "" OrElse Method <> "" Then s &= " [" & [Class] & "." & Method & "]"
            Return s
        End Function
    End Class

    ''' <summary>
    ''' Message catalogue: an ini file whose sections are domains and whose keys are labels.
    ''' </summary>
    Public Class GMMessage
        Private mFile As GConfig

        Public Function Init(ByVal path As String) As Boolean
            mFile = New GConfig
            Return mFile.Init(path)
        End Function

        Public Function FindMessage(ByVal domain As Integer, ByVal label As Integer) As String
            Dim s As String = ""
            If mFile IsNot Nothing Then mFile.ReadString(CStr(domain), CStr(label), "", s)
            Return s
        End Function
    End Class

    ''' <summary>Ini file access. Values are read raw by ReadSection, unquoted by ReadString.</summary>
    Public Class GConfig
        Public bUseOpenFile As Boolean
        Private mPath As String

        Public Function Init(ByVal path As String) As Boolean
            mPath = path
            Return File.Exists(path)
        End Function

        Private Function Lines() As List(Of String)
            If mPath Is Nothing OrElse Not File.Exists(mPath) Then Return Nothing
            Try
                Using fs As New FileStream(mPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using sr As New StreamReader(fs, True)
                        Return New List(Of String)(sr.ReadToEnd().Replace(vbCr, "").Split(ChrW(10)))
                    End Using
                End Using
            Catch ex As IOException
                Return Nothing
            End Try
        End Function

        Private Shared Function IsSection(ByVal line As String, ByVal section As String) As Boolean
            Dim t As String = line.Trim()
            Return t.StartsWith("[") AndAlso t.EndsWith("]") AndAlso String.Equals(t.Substring(1, t.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The raw key=value pairs of a section, in file order, duplicates kept.</summary>
        Private Function Pairs(ByVal section As String, ByRef found As Boolean) As List(Of KeyValuePair(Of String, String))
            Dim result As New List(Of KeyValuePair(Of String, String))
            Dim all As List(Of String) = Lines()
            Dim inSection As Boolean
            found = False
            If all Is Nothing Then Return Nothing
            For Each line As String In all
                Dim t As String = line.Trim()
                If t.StartsWith("[") Then
                    inSection = IsSection(t, section)
                    If inSection Then found = True
                ElseIf inSection AndAlso t <> "" AndAlso Not t.StartsWith(";") Then
                    Dim k As Integer = t.IndexOf("="c)
                    If k > 0 Then result.Add(New KeyValuePair(Of String, String)(t.Substring(0, k).Trim(), t.Substring(k + 1).Trim()))
                End If
            Next
            Return result
        End Function

        ''' <summary>False when the file cannot be read, or when a mandatory key is missing.</summary>
        Public Function ReadString(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByRef value As String, Optional ByVal bMandatory As Boolean = False) As Boolean
            Dim found As Boolean
            Dim p As List(Of KeyValuePair(Of String, String)) = Pairs(section, found)
            value = defaultValue
            If p Is Nothing Then Return False
            For Each kv As KeyValuePair(Of String, String) In p
                If String.Equals(kv.Key, key, StringComparison.OrdinalIgnoreCase) Then
                    value = kv.Value
                    If value.Length >= 2 AndAlso value.StartsWith("""") AndAlso value.EndsWith("""") Then value = value.Substring(1, value.Length - 2)
                    Return True
                End If
            Next
            Return Not bMandatory
        End Function

        Public Function ReadInteger(ByVal section As String, ByVal key As String, ByVal defaultValue As Integer, ByRef value As Integer) As Boolean
            Dim s As String = Nothing
            value = defaultValue
            If Not ReadString(section, key, CStr(defaultValue), s) Then Return False
            Return Integer.TryParse(s, value)
        End Function

        Public Function ReadBoolean(ByVal section As String, ByVal key As String, ByVal defaultValue As Boolean, ByRef value As Boolean) As Boolean
            Dim s As String = Nothing
            value = defaultValue
            If Not ReadString(section, key, "", s) Then Return False
            Select Case s.Trim().ToUpperInvariant()
                Case "" : value = defaultValue
                Case "1", "-1", "TRUE", "YES", "Y", "VRAI" : value = True
                Case "0", "FALSE", "NO", "N", "FAUX" : value = False
                Case Else : Return False
            End Select
            Return True
        End Function

        Public Function ReadSection(ByVal section As String, ByRef count As Short, ByRef keys() As String, ByRef values() As String) As Boolean
            Dim found As Boolean
            Dim p As List(Of KeyValuePair(Of String, String)) = Pairs(section, found)
            count = 0
            If p Is Nothing OrElse p.Count = 0 Then Return False
            count = CShort(p.Count)
            ReDim keys(p.Count - 1)
            ReDim values(p.Count - 1)
            For i As Integer = 0 To p.Count - 1
                keys(i) = p(i).Key
                values(i) = p(i).Value
            Next
            Return True
        End Function

        ''' <summary>Sets a key, creating the file and the section when needed.</summary>
        Public Function WriteString(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
            Try
                Dim all As List(Of String) = Lines()
                If all Is Nothing Then all = New List(Of String)
                Dim inSection As Boolean, sectionEnd As Integer = -1
                For i As Integer = 0 To all.Count - 1
                    Dim t As String = all(i).Trim()
                    If t.StartsWith("[") Then
                        If inSection Then Exit For
                        inSection = IsSection(t, section)
                        If inSection Then sectionEnd = i + 1
                    ElseIf inSection Then
                        Dim k As Integer = t.IndexOf("="c)
                        If k > 0 AndAlso String.Equals(t.Substring(0, k).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                            all(i) = key & "=" & value
                            File.WriteAllLines(mPath, all)
                            Return True
                        End If
                        If t <> "" Then sectionEnd = i + 1
                    End If
                Next
                If sectionEnd < 0 Then
                    While all.Count > 0 AndAlso all(all.Count - 1).Trim() = "" : all.RemoveAt(all.Count - 1) : End While
                    all.Add("[" & section & "]")
                    sectionEnd = all.Count
                End If
                all.Insert(sectionEnd, key & "=" & value)
                File.WriteAllLines(mPath, all)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function WriteLong(ByVal section As String, ByVal key As String, ByVal value As Long) As Boolean
            Return WriteString(section, key, CStr(value))
        End Function

        Public Function WriteDate(ByVal section As String, ByVal key As String, ByVal value As Date) As Boolean
            Return WriteString(section, key, value.ToString("yyyy-MM-dd HH:mm:ss"))
        End Function

        Public Function WriteDouble(ByVal section As String, ByVal key As String, ByVal value As Double) As Boolean
            Return WriteString(section, key, value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Function
    End Class

    ''' <summary>Mail settings, read from the [Mail] section of the settings file.</summary>
    Public Class GConfigMail
        Public Sender As String = ""
        Public SmtpServer As String = ""
        Public SmtpPort As Integer = -1
        Public SmtpLogin As String = ""
        Public SmtpPassword As String = ""
        Public UseSSL As Boolean

        Public Sub New()
            Dim cfg As New GConfig
            Dim path As String = Environment.GetEnvironmentVariable(GGBasic.SettingsVariable)
            If String.IsNullOrEmpty(path) OrElse Not cfg.Init(path) Then Exit Sub
            cfg.ReadString("Mail", "Sender", "", Sender)
            cfg.ReadString("Mail", "SmtpServer", "", SmtpServer)
            cfg.ReadInteger("Mail", "SmtpPort", -1, SmtpPort)
            cfg.ReadString("Mail", "SmtpLogin", "", SmtpLogin)
            cfg.ReadString("Mail", "SmtpPassword", "", SmtpPassword)
            cfg.ReadBoolean("Mail", "UseSSL", False, UseSSL)
        End Sub
    End Class

#Region "Value holders"
    Public Class GBString
        Public Property Value As String = ""

        Public Sub Replace(ByVal find As String, ByVal replacement As String)
            Value = Value.Replace(find, replacement)
        End Sub

        Public Function VBtoSQL() As String
            Return "'" & Value.Replace("'", "''") & "'"
        End Function

        Public Function VBtoSQLEgal() As String
            Return "=" & VBtoSQL()
        End Function

        Public Sub SQLToVB(ByVal dbValue As Object)
            If dbValue Is Nothing OrElse IsDBNull(dbValue) Then Value = "" Else Value = CStr(dbValue)
        End Sub
    End Class

    ''' <summary>A date; the null date is Date.MinValue and goes to SQL as NULL.</summary>
    Public Class GBDate
        Public Property Value As Date

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Value = Date.MinValue
            End Get
        End Property

        Public ReadOnly Property TimeIsNull As Boolean
            Get
                Return Value.TimeOfDay = TimeSpan.Zero
            End Get
        End Property

        Public ReadOnly Property DateFormatStringRevDB As String
            Get
                Return Value.ToString("yyyyMMdd")
            End Get
        End Property

        Public Sub SetDateTimeNull()
            Value = Date.MinValue
        End Sub

        Public Function IsDayInfTo(ByVal other As GBDate) As Boolean
            Return Value.Date < other.Value.Date
        End Function

        Public Function IsDayEgalTo(ByVal other As GBDate) As Boolean
            Return Value.Date = other.Value.Date
        End Function

        Public Function DateTimeVBtoSQL(ByVal baseType As GDeclaration.EDBDriverType) As String
            If IsNull Then Return "NULL"
            Return "'" & Value.ToString("yyyy-MM-dd HH:mm:ss") & "'"
        End Function

        Public Function DateVBtoSQL(ByVal baseType As GDeclaration.EDBDriverType) As String
            If IsNull Then Return "NULL"
            Return "'" & Value.ToString("yyyy-MM-dd") & " 00:00:00'"
        End Function

        Public Sub SQLToVB(ByVal dbValue As Object)
            If dbValue Is Nothing OrElse IsDBNull(dbValue) Then SetDateTimeNull() Else Value = CDate(dbValue)
        End Sub
    End Class

    Public Class GBBoolean
        Public Property Value As Boolean

        Public Function VBtoSQL(ByVal baseType As GDeclaration.EDBDriverType) As String
            Return If(Value, "1", "0")
        End Function

        Public Sub SQLToVB(ByVal dbValue As Object, Optional ByVal baseType As GDeclaration.EDBDriverType = GDeclaration.EDBDriverType.DriverNULL)
            Value = Not (dbValue Is Nothing OrElse IsDBNull(dbValue)) AndAlso CBool(dbValue)
        End Sub
    End Class

    Public Class GBDouble
        Public Property Value As Double

        Public Function VBtoSQL() As String
            Return Value.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Sub SQLToVB(ByVal dbValue As Object)
            If dbValue Is Nothing OrElse IsDBNull(dbValue) Then Value = 0 Else Value = CDbl(dbValue)
        End Sub
    End Class
#End Region

    ''' <summary>A 1-based string collection, like a VB Collection.</summary>
    Public Class GCollectionString
        Implements IEnumerable
        Private mCol As New Collection

        Public Sub Add(ByVal item As String, Optional ByVal key As Object = Nothing, Optional ByVal before As Object = Nothing, Optional ByVal after As Object = Nothing)
            mCol.Add(item, key, before, after)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mCol.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As String
            Get
                Return CStr(mCol.Item(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mCol.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The DSN registry: Dsn.ini under GLocalPath, one section per name with its Driver (Access or
    ''' SQLServer) and its Database file.
    ''' </summary>
    Public Class GDsn
        Public Name As String = ""
        Public Driver As GDeclaration.EDBDriverType
        Public Database As String = ""

        Public Shared Function RegistryPath() As String
            Return GBGlobal.GB.GLocalPath & "\Dsn.ini"
        End Function

        Public ReadOnly Property AccessDBQ As String
            Get
                Return Database
            End Get
        End Property

        Public ReadOnly Property SQLDatabase As String
            Get
                Return Database
            End Get
        End Property

        Public Sub InitAccess(ByVal dsnName As String, ByVal mdbPath As String)
            Name = dsnName
            Driver = GDeclaration.EDBDriverType.EDBDTAccess
            Database = mdbPath
        End Sub

        Public Sub InitSQLServer(ByVal dsnName As String, ByVal dbPath As String)
            Name = dsnName
            Driver = GDeclaration.EDBDriverType.EDBDTSQLServer
            Database = dbPath
        End Sub

        Public Function AddNew(Optional ByVal bCommit As Boolean = True) As Boolean
            Dim reg As New GConfig
            reg.Init(RegistryPath())
            Return reg.WriteString(Name, "Driver", If(Driver = GDeclaration.EDBDriverType.EDBDTSQLServer, "SQLServer", "Access")) AndAlso reg.WriteString(Name, "Database", Database)
        End Function

        Public Function Delete(Optional ByVal bCommit As Boolean = True) As Boolean
            Dim reg As New GConfig
            reg.Init(RegistryPath())
            Return reg.WriteString(Name, "Driver", "")
        End Function

        Public Function Find(ByVal dsnName As String, Optional ByRef driverType As GDeclaration.EDBDriverType = GDeclaration.EDBDriverType.DriverNULL) As Boolean
            Dim reg As New GConfig, drv As String = ""
            reg.Init(RegistryPath())
            reg.ReadString(dsnName, "Driver", "", drv)
            If drv = "" Then Return False
            Name = dsnName
            Driver = If(drv.Equals("SQLServer", StringComparison.OrdinalIgnoreCase), GDeclaration.EDBDriverType.EDBDTSQLServer, GDeclaration.EDBDriverType.EDBDTAccess)
            reg.ReadString(dsnName, "Database", "", Database)
            driverType = Driver
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A database opened by DSN: an SQLite file. Jet/T-SQL that SQLite lacks is rewritten by
    ''' ToSQLite, and nowhere else.
    ''' </summary>
    Public Class GMDB
        Implements IDisposable
        Private mCn As SqliteConnection
        Private mTr As SqliteTransaction
        Public BaseType As GDeclaration.EDBDriverType = GDeclaration.EDBDriverType.DriverNULL
        Public DSN As String = ""
        Public FileName As String = ""

        ''' <summary>A path the code writes with backslashes, as this system reads it.</summary>
        Public Shared Function LocalPath(ByVal p As String) As String
            Return p.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        Public Function Init(ByVal dsnName As String) As Boolean
            Dim d As New GDsn
            If Not d.Find(dsnName) Then Return False
            Return OpenFile(d.Database, d.Driver, dsnName)
        End Function

        Public Function OpenFile(ByVal file As String, ByVal driver As GDeclaration.EDBDriverType, Optional ByVal dsnName As String = "") As Boolean
            Dispose()
            If Not IO.File.Exists(LocalPath(file)) Then Return False
            Try
                mCn = New SqliteConnection("Data Source=" & LocalPath(file) & ";Pooling=False")
                mCn.Open()
                AddFunctions(mCn)
                BaseType = driver
                DSN = dsnName
                FileName = file
                Return True
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GMDB", "Init", file)
                mCn = Nothing
                Return False
            End Try
        End Function

        Public Shared Sub AddFunctions(ByVal cn As SqliteConnection)
            SqliteFunction.RegisterFunction(GetType(SqlLen))
            SqliteFunction.RegisterFunction(GetType(SqlLeft))
            SqliteFunction.RegisterFunction(GetType(SqlRight))
        End Sub

        ''' <summary>
        ''' The one rewrite: TOP n, SELECT ... INTO t FROM, UPDATE T SET T.c = ... FROM, and the Jet
        ''' FROM t IN 'file' clause; LEFT( and RIGHT( calls get quoted names (SQLite reads the bare
        ''' words as join keywords).
        ''' </summary>
        Public Shared Function ToSQLite(ByVal sql As String, ByRef attach As String) As String
            Dim m As Match
            attach = Nothing
            ' LEFT(x, n) / RIGHT(x, n) -> "LEFT"(x, n) / "RIGHT"(x, n), the registered functions
            sql = Regex.Replace(sql, "\b(LEFT|RIGHT)\s*\(", """$1""(", RegexOptions.IgnoreCase)
            ' SELECT TOP n ... -> SELECT ... LIMIT n
            m = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            ' LIMIT stops at exactly n rows, whereas Jet's TOP n also returns rows tied with the
            ' last one in the ORDER BY, so an Access query with ties gets fewer rows from this
            ' stub.
            If m.Success Then sql = "SELECT " & sql.Substring(m.Length) & " LIMIT " & m.Groups(1).Value
            ' Jet: FROM t IN 'file' -> the file is attached as src and the table read from it
            m = Regex.Match(sql, "\bFROM\s+(\w+)\s+IN\s+'([^']*)'", RegexOptions.IgnoreCase)
            If m.Success Then
                attach = m.Groups(2).Value
                sql = sql.Substring(0, m.Index) & "FROM src." & m.Groups(1).Value & sql.Substring(m.Index + m.Length)
            End If
            ' SELECT cols INTO t FROM ... -> CREATE TABLE t AS SELECT cols FROM ...
            m = Regex.Match(sql, "^\s*SELECT\s+(.*?)\s+INTO\s+(\w+)\s+FROM\s", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' Jet and SQL Server SELECT INTO keep the source column types, but SQLite's CREATE
            ' TABLE AS declares each column by affinity (INT, REAL, TEXT, NUM or none), so a
            ' DATETIME column comes back declared NUM and DAO.Field.FromDeclared reads it as
            ' dbDecimal.
            If m.Success Then sql = "CREATE TABLE " & m.Groups(2).Value & " AS SELECT " & m.Groups(1).Value & " FROM " & sql.Substring(m.Length)
            ' UPDATE T SET T.c = x.c, ... FROM x WHERE ... : the SET targets lose their qualifier
            m = Regex.Match(sql, "^\s*UPDATE\s+(\w+)\s+SET\s", RegexOptions.IgnoreCase)
            If m.Success Then
                Dim target As String = m.Groups(1).Value
                sql = Regex.Replace(sql, "([,\s])" & target & "\.(\w+)\s*=", "$1$2 =", RegexOptions.IgnoreCase)
            End If
            Return sql
        End Function

        Private Function Command(ByVal sql As String) As SqliteCommand
            Dim attach As String = Nothing
            Dim text As String = ToSQLite(sql, attach)
            If attach IsNot Nothing Then
                Using a As New SqliteCommand("ATTACH DATABASE @f AS src", mCn)
                    a.Parameters.AddWithValue("@f", LocalPath(attach))
                    a.ExecuteNonQuery()
                End Using
            End If
            Dim cmd As New SqliteCommand(text, mCn)
            cmd.Transaction = mTr
            Return cmd
        End Function

        Private Sub Detach()
            Try
                Using d As New SqliteCommand("DETACH DATABASE src", mCn) : d.ExecuteNonQuery() : End Using
            Catch ex As SqliteException
            End Try
        End Sub

        ''' <summary>True when the statement ran, whatever number of rows it touched.</summary>
        Public Function ExecuteQuery(ByVal sql As String) As Boolean
            If mCn Is Nothing Then Return False
            Try
                Using cmd As SqliteCommand = Command(sql)
                    cmd.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GMDB", "ExecuteQuery", sql)
                Return False
            Finally
                If sql.IndexOf(" IN '", StringComparison.OrdinalIgnoreCase) >= 0 Then Detach()
            End Try
        End Function

        Public Function ExecuteQueryWithResult(ByVal sql As String, ByRef rs As GMDBResultSet, ByRef count As Integer) As Boolean
            count = 0
            If Not ExecuteQueryWithResultNoNbr(sql, rs) Then Return False
            count = rs.RecordCount
            Return True
        End Function

        Public Function ExecuteQueryWithResultNoNbr(ByVal sql As String, ByRef rs As GMDBResultSet) As Boolean
            If mCn Is Nothing Then Return False
            Try
                Using cmd As SqliteCommand = Command(sql)
                    Using rd As SqliteDataReader = cmd.ExecuteReader()
                        rs = New GMDBResultSet(rd)
                    End Using
                End Using
                Return True
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GMDB", "ExecuteQueryWithResult", sql)
                Return False
            Finally
                If sql.IndexOf(" IN '", StringComparison.OrdinalIgnoreCase) >= 0 Then Detach()
            End Try
        End Function

        Public Function BeginTransaction() As Boolean
            If mCn Is Nothing OrElse mTr IsNot Nothing Then Return False
            mTr = mCn.BeginTransaction()
            Return True
        End Function

        Public Function EndTransaction(ByVal commit As Boolean) As Boolean
            If mTr Is Nothing Then Return False
            Try
                If commit Then mTr.Commit() Else mTr.Rollback()
                Return True
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GMDB", "EndTransaction")
                Return False
            Finally
                mTr.Dispose()
                mTr = Nothing
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If mTr IsNot Nothing Then mTr.Dispose() : mTr = Nothing
            If mCn IsNot Nothing Then mCn.Dispose() : mCn = Nothing
        End Sub
    End Class

    <SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class SqlLen
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            ' Trailing spaces are not counted, as in SQL Server's LEN; Jet's Len counts them, so
            ' on a database opened as Access this stub returns less for padded text.
            Return CStr(args(0)).TrimEnd(" "c).Length
        End Function
    End Class

    <SqliteFunction(Name:="LEFT", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class SqlLeft
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return Strings.Left(CStr(args(0)), CInt(args(1)))
        End Function
    End Class

    <SqliteFunction(Name:="RIGHT", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class SqlRight
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return Strings.Right(CStr(args(0)), CInt(args(1)))
        End Function
    End Class

    ''' <summary>A result set read whole, positioned on its first row.</summary>
    Public Class GMDBResultSet
        Public ReadOnly Names As New List(Of String)
        Public ReadOnly Types As New List(Of String)
        Public ReadOnly Rows As New List(Of Object())
        Private mPos As Integer

        Public Class GColumn
            Public Value As Object
        End Class

        Public Sub New(ByVal rd As SqliteDataReader)
            For i As Integer = 0 To rd.FieldCount - 1
                Names.Add(rd.GetName(i))
                Types.Add(rd.GetDataTypeName(i))
            Next
            While rd.Read()
                Dim row(rd.FieldCount - 1) As Object
                For i As Integer = 0 To rd.FieldCount - 1
                    Try
                        row(i) = rd.GetValue(i)
                    Catch ex As FormatException
                        row(i) = rd.GetString(i)
                    End Try
                Next
                Rows.Add(row)
            End While
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return Names.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return mPos >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property rdoColumns(ByVal name As String) As GColumn
            Get
                Dim i As Integer = Names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New ArgumentException("Unknown column " & name)
                Return New GColumn With {.Value = If(EOF, DBNull.Value, Rows(mPos)(i))}
            End Get
        End Property

        Public Sub MoveFirst()
            mPos = 0
        End Sub

        Public Sub MoveNext()
            If mPos < Rows.Count Then mPos += 1
        End Sub

        Public Sub Close()
        End Sub
    End Class

    ''' <summary>A log file under GLocalPath\Log.</summary>
    Public Class GLogFile
        Private mPath As String

        Public Function Init(ByVal name As String) As Boolean
            Dim dir As String = GMDB.LocalPath(GBGlobal.GB.GLocalPath & "\Log")
            Directory.CreateDirectory(dir)
            mPath = Path.Combine(dir, name)
            Return True
        End Function

        Public Sub Reset()
            File.WriteAllText(mPath, "")
        End Sub

        Public Sub Log(ByVal msg As String, Optional ByVal withDateHour As Boolean = False, Optional ByVal withCRLF As Boolean = True)
            If withDateHour Then msg = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & msg
            If withCRLF Then msg &= vbCrLf
            File.AppendAllText(mPath, msg)
        End Sub

        Public Sub SkipLine()
            File.AppendAllText(mPath, vbCrLf)
        End Sub

        Public Function ShrinkKeepLines(ByVal n As Integer) As Boolean
            Try
                If Not File.Exists(mPath) Then Return True
                Dim lines() As String = File.ReadAllLines(mPath)
                If lines.Length > n Then File.WriteAllLines(mPath, lines.Skip(lines.Length - n).ToArray())
                Return True
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GLogFile", "ShrinkKeepLines", mPath)
                Return False
            End Try
        End Function

        Public Function GetText(ByRef text As String) As Boolean
            Try
                text = If(File.Exists(mPath), File.ReadAllText(mPath), "")
                Return True
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GLogFile", "GetText", mPath)
                Return False
            End Try
        End Function
    End Class

    ''' <summary>Does not implement the suite's coding: Decrypt hands each line back unchanged.</summary>
    Public Class GCryptor
        Public Enum ECryptorCodingType
            NiodCoding
        End Enum

        Public Sub New(ByVal codingType As ECryptorCodingType)
        End Sub

        Public Function Decrypt(ByVal line As String) As String
            Return line
        End Function
    End Class

    Public Class GBasicFile
        Public Path As String = ""

        Public Shared Function DeleteFile(ByVal filePath As String) As Boolean
            Try
                If File.Exists(filePath) Then File.Delete(filePath)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function Delete() As Boolean
            Return DeleteFile(Path)
        End Function

        Public Function GetName() As String
            Return IO.Path.GetFileName(GMDB.LocalPath(Path))
        End Function
    End Class

    ''' <summary>A folder listing: the files a wildcard pattern matches, in name order.</summary>
    Public Class GDirectory
        Public Root As String = ""
        Private mFiles As New List(Of String)

        ''' <summary>A Windows-style pattern (* and ?, any case; *.* is every file) as a regex.</summary>
        Public Shared Function Wildcard(ByVal pattern As String) As Regex
            If pattern = "*.*" Then pattern = "*"
            Return New Regex("^" & Regex.Escape(pattern).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase)
        End Function

        Public Function FindFirstSubDirectory(ByRef name As String) As Boolean
            If Not Directory.Exists(GMDB.LocalPath(Root)) Then Return False
            Dim dirs() As String = Directory.GetDirectories(GMDB.LocalPath(Root))
            If dirs.Length = 0 Then Return False
            Array.Sort(dirs)
            name = Path.GetFileName(dirs(0))
            Return True
        End Function

        Public Function FindFirstFile(ByVal pattern As String) As GBasicFile
            mFiles.Clear()
            If Directory.Exists(GMDB.LocalPath(Root)) Then
                Dim re As Regex = Wildcard(pattern)
                For Each f As String In Directory.GetFiles(GMDB.LocalPath(Root))
                    If re.IsMatch(Path.GetFileName(f)) Then mFiles.Add(Path.GetFileName(f))
                Next
                mFiles.Sort(StringComparer.OrdinalIgnoreCase)
            End If
            Return FindNextFile()
        End Function

        Public Function FindNextFile() As GBasicFile
            If mFiles.Count = 0 Then Return Nothing
            Dim f As New GBasicFile With {.Path = Root.TrimEnd("\"c, "/"c) & "\" & mFiles(0)}
            mFiles.RemoveAt(0)
            Return f
        End Function
    End Class

    Public Class GDrive
        Public Value As String = ""

        Public Function IsAccessible(ByVal a As Boolean, ByVal b As Boolean, ByVal c As Boolean) As Boolean
            Return Directory.Exists(GMDB.LocalPath(Value))
        End Function
    End Class

    ''' <summary>An .mdb file opened directly, as DAO does.</summary>
    Public Class GMDBDAO
        Implements IDisposable
        Public Base As DAO.Database

        Private mDB As GMDB

        ''' <summary>True when the file opens as a database; an empty or foreign file gives False.</summary>
        Public Function Init(ByVal mdbPath As String) As Boolean
            Dim rs As GMDBResultSet = Nothing
            Dispose()
            If Not File.Exists(GMDB.LocalPath(mdbPath)) OrElse New FileInfo(GMDB.LocalPath(mdbPath)).Length = 0 Then Return False
            mDB = New GMDB
            If Not mDB.OpenFile(mdbPath, GDeclaration.EDBDriverType.EDBDTAccess) OrElse Not mDB.ExecuteQueryWithResultNoNbr("SELECT COUNT(*) FROM sqlite_master", rs) Then Dispose() : Return False
            Base = New DAO.Database(mDB)
            Return True
        End Function

        Public Function ExecuteQueryWithResult(ByVal sql As String, ByRef rs As DAO.Recordset, ByRef count As Integer) As Boolean
            Dim res As GMDBResultSet = Nothing
            count = 0
            If mDB Is Nothing OrElse Not mDB.ExecuteQueryWithResultNoNbr(sql, res) Then Return False
            rs = New DAO.Recordset(res.Names, res.Types, res.Rows)
            count = rs.RecordCount
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If mDB IsNot Nothing Then mDB.Dispose() : mDB = Nothing
            Base = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Info-ZIP style zip on SharpZipLib. Return codes: 0 success, otherwise the Info-ZIP ZE_/UE_
    ''' code (ZE_OPEN 18, ZE_CREAT 15, UE_STRUCT 3, UE_OPEN 29).
    ''' </summary>
    Public Class GZip
        Public Event ZipRenameCallback(ByRef ItemName As String, ByRef iDate As Integer, ByRef iTime As Integer, ByRef lAttrib As Integer, ByRef OrigItemName As String, ByRef rc As Integer)

        ''' <summary>
        ''' Zips a list of space-separated, optionally quoted files. Each entry is offered to
        ''' ZipRenameCallback with its Info-ZIP name (forward slashes) as OrigItemName and is
        ''' stored under the ItemName the handler gives back. Multi-volume is not rebuilt.
        ''' </summary>
        Public Function ZIPFiles(ByVal comment As String, ByVal fileList As String, ByVal zipPath As String, Optional ByVal p4 As Object = Nothing, Optional ByVal bMultiVolume As Boolean = False) As Short
            Dim files As New List(Of String)
            For Each m As Match In Regex.Matches(fileList, """([^""]*)""|(\S+)")
                files.Add(If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value))
            Next
            For Each f As String In files
                If Not File.Exists(GMDB.LocalPath(f)) Then
                    GBGlobal.GB.Error.InitWithString("Cannot open " & f, GDeclaration.EErrorLevel.ErrorLevelError, "GZip", "ZIPFiles", zipPath)
                    Return 18
                End If
            Next
            Try
                Using zs As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(GMDB.LocalPath(zipPath)))
                    zs.SetComment(comment)
                    For Each f As String In files
                        Dim info As New FileInfo(GMDB.LocalPath(f))
                        Dim t As Date = info.LastWriteTime
                        Dim origName As String = f.Replace("\"c, "/"c)
                        Dim itemName As String = Regex.Replace(origName, "^([A-Za-z]:)?/*", "")
                        Dim iDate As Integer = ((t.Year - 1980) << 9) Or (t.Month << 5) Or t.Day
                        Dim iTime As Integer = (t.Hour << 11) Or (t.Minute << 5) Or (t.Second \ 2)
                        Dim lAttrib As Integer = CInt(info.Attributes)
                        Dim rc As Integer = 0
                        RaiseEvent ZipRenameCallback(itemName, iDate, iTime, lAttrib, origName, rc)
                        zs.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(itemName) With {.DateTime = t, .Size = info.Length})
                        Using fs As FileStream = info.OpenRead()
                            fs.CopyTo(zs)
                        End Using
                        zs.CloseEntry()
                    Next
                End Using
                Return 0
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GZip", "ZIPFiles", zipPath)
                Return 15
            End Try
        End Function

        ''' <summary>Extracts the entries whose name matches fileSpec ("*.*" is every entry) into destFolder.</summary>
        Public Function UnZIPFiles(ByVal zipPath As String, ByVal destFolder As String, ByVal fileSpec As String, Optional ByVal p4 As Object = Nothing, Optional ByVal bKeepFolders As Boolean = True, Optional ByVal p6 As Object = Nothing, Optional ByVal bBatch As Boolean = False) As Short
            Dim zf As ICSharpCode.SharpZipLib.Zip.ZipFile
            Try
                zf = New ICSharpCode.SharpZipLib.Zip.ZipFile(GMDB.LocalPath(zipPath))
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GZip", "UnZIPFiles", zipPath)
                Return 3
            End Try
            Try
                For Each e As ICSharpCode.SharpZipLib.Zip.ZipEntry In zf
                    If Not e.IsFile Then Continue For
                    Dim name As String = e.Name.Replace("\"c, "/"c)
                    If Not (fileSpec = "*.*" OrElse name.Substring(name.LastIndexOf("/"c) + 1) Like fileSpec) Then Continue For
                    If Not bKeepFolders Then name = name.Substring(name.LastIndexOf("/"c) + 1)
                    Dim target As String = Path.Combine(GMDB.LocalPath(destFolder), name.Replace("/"c, Path.DirectorySeparatorChar))
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    Using src As Stream = zf.GetInputStream(e), dst As FileStream = File.Create(target)
                        src.CopyTo(dst)
                    End Using
                    File.SetLastWriteTime(target, e.DateTime)
                Next
                Return 0
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GZip", "UnZIPFiles", zipPath)
                Return 29
            Finally
                zf.Close()
            End Try
        End Function

        Public Function GetComment(ByVal zipPath As String, ByRef comment As String) As Boolean
            Try
                Using zf As New ICSharpCode.SharpZipLib.Zip.ZipFile(GMDB.LocalPath(zipPath))
                    comment = zf.ZipFileComment
                End Using
                Return True
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GZip", "GetComment", zipPath)
                Return False
            End Try
        End Function
    End Class

    ''' <summary>FTP sessions over the framework's FtpWebRequest; the host may carry a port ("host:port").</summary>
    Public Class GFTPMgr
        Private mSessions As New List(Of GFTPSession)
        Public PassiveMode As Boolean = True

        ''' <summary>Opens a session and checks the login by listing the root; a refusal sets GB.Error.</summary>
        Public Function CreateSession(ByVal host As String, ByVal user As String, ByVal password As String, ByRef session As GFTPSession) As Boolean
            Dim s As New GFTPSession(host, user, password, PassiveMode)
            Try
                s.Request("\", WebRequestMethods.Ftp.ListDirectory, True).GetResponse().Close()
            Catch ex As Exception
                GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GFTPMgr", "CreateSession", user & "@" & host)
                Return False
            End Try
            mSessions.Add(s)
            session = s
            Return True
        End Function

        Public Sub CloseAllSessions()
            For Each s As GFTPSession In mSessions
                s.Close()
            Next
            mSessions.Clear()
        End Sub
    End Class

    ''' <summary>
    ''' One FTP login. Remote paths are written with backslashes from the FTP root. Every command is
    ''' one request (binary, passive unless the manager says otherwise); a closed session refuses them.
    ''' </summary>
    Public Class GFTPSession
        Private mHost, mUser, mPassword As String
        Private mClosed, mPassive As Boolean
        Private mFound As New List(Of Object())

        Public Sub New(ByVal host As String, ByVal user As String, ByVal password As String, ByVal passive As Boolean)
            mPassive = passive
            mHost = If(host.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase), host.Substring(6), host).TrimEnd("/"c)
            mUser = user
            mPassword = password
        End Sub

        Friend Sub Close()
            mClosed = True
        End Sub

        Friend Function Request(ByVal remote As String, ByVal method As String, Optional ByVal asFolder As Boolean = False) As FtpWebRequest
            If mClosed Then Throw New InvalidOperationException("FTP session closed")
            Dim parts As New List(Of String)
            For Each p As String In remote.Split("\"c, "/"c)
                If p <> "" Then parts.Add(Uri.EscapeDataString(p))
            Next
            Dim req As FtpWebRequest = CType(WebRequest.Create("ftp://" & mHost & "/" & String.Join("/", parts) & If(asFolder AndAlso parts.Count > 0, "/", "")), FtpWebRequest)
            req.Method = method
            If mUser <> "" Then req.Credentials = New NetworkCredential(mUser, mPassword)
            req.UsePassive = mPassive
            req.UseBinary = True
            req.KeepAlive = False
            req.Timeout = 20000
            Return req
        End Function

        Private Function Fail(ByVal ex As Exception, ByVal method As String, ByVal remote As String) As Boolean
            GBGlobal.GB.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.ErrorLevelError, "GFTPSession", method, remote)
            Return False
        End Function

        Public Function SendFile(ByVal local As String, ByVal remote As String) As Boolean
            Try
                Dim req As FtpWebRequest = Request(remote, WebRequestMethods.Ftp.UploadFile)
                Using src As Stream = File.OpenRead(GMDB.LocalPath(local)), dst As Stream = req.GetRequestStream()
                    src.CopyTo(dst)
                End Using
                req.GetResponse().Close()
                Return True
            Catch ex As Exception
                Return Fail(ex, "SendFile", remote)
            End Try
        End Function

        ''' <summary>The local file is written only once the server has answered.</summary>
        Public Function ReceiveFile(ByVal local As String, ByVal remote As String) As Boolean
            Try
                Using resp As WebResponse = Request(remote, WebRequestMethods.Ftp.DownloadFile).GetResponse(), src As Stream = resp.GetResponseStream(), dst As Stream = File.Create(GMDB.LocalPath(local))
                    src.CopyTo(dst)
                End Using
                Return True
            Catch ex As Exception
                Return Fail(ex, "ReceiveFile", remote)
            End Try
        End Function

        ''' <summary>True also when the file is already absent.</summary>
        Public Function DeleteFile(ByVal remote As String) As Boolean
            Try
                Request(remote, WebRequestMethods.Ftp.DeleteFile).GetResponse().Close()
                Return True
            Catch ex As Exception
                Dim name As String = ""
                If Not mClosed AndAlso Not FindFirstFile(remote, name, 0, Nothing) Then Return True
                ResetFind()
                Return Fail(ex, "DeleteFile", remote)
            End Try
        End Function

        Public Function IsDirectoryExist(ByVal remote As String) As Boolean
            Try
                Request(remote, WebRequestMethods.Ftp.ListDirectory, True).GetResponse().Close()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Creates each missing folder of dest, a full path from the FTP root.</summary>
        Public Function IsDestinationOK(ByVal root As String, ByVal dest As String) As Boolean
            Dim folder As String = ""
            For Each p As String In dest.Split("\"c, "/"c)
                If p = "" Then Continue For
                folder &= "\" & p
                If IsDirectoryExist(folder) Then Continue For
                Try
                    Request(folder, WebRequestMethods.Ftp.MakeDirectory).GetResponse().Close()
                Catch ex As Exception
                    Return Fail(ex, "IsDestinationOK", folder)
                End Try
            Next
            Return True
        End Function

        Public Sub ResetFind()
            mFound.Clear()
        End Sub

        ''' <summary>Lists the folder of remotePattern (LIST, Unix format) and keeps the files whose name matches.</summary>
        Public Function FindFirstFile(ByVal remotePattern As String, ByRef name As String, ByRef size As Integer, ByRef modified As Date) As Boolean
            mFound.Clear()
            Dim k As Integer = remotePattern.LastIndexOfAny({"\"c, "/"c})
            Dim re As Regex = GDirectory.Wildcard(If(remotePattern.Substring(k + 1) = "", "*", remotePattern.Substring(k + 1)))
            Dim text As String
            Try
                Using resp As WebResponse = Request(remotePattern.Substring(0, k + 1), WebRequestMethods.Ftp.ListDirectoryDetails, True).GetResponse(), sr As New StreamReader(resp.GetResponseStream())
                    text = sr.ReadToEnd()
                End Using
            Catch ex As Exception
                Return False
            End Try
            Dim ls As New Regex("^-\S*\s+\d+\s+\S+\s+\S+\s+(\d+)\s+(\w{3}\s+\d+\s+(?:\d+:\d+|\d{4}))\s(.+)$")
            For Each line As String In text.Replace(vbCr, "").Split(ChrW(10))
                Dim m As Match = ls.Match(line)
                If m.Success AndAlso re.IsMatch(m.Groups(3).Value) Then mFound.Add({m.Groups(3).Value, CInt(m.Groups(1).Value), ListDate(m.Groups(2).Value)})
            Next
            Return FindNextFile(name, size, modified)
        End Function

        Public Function FindNextFile(ByRef name As String, ByRef size As Integer, ByRef modified As Date) As Boolean
            If mFound.Count = 0 Then Return False
            name = CStr(mFound(0)(0))
            size = CInt(mFound(0)(1))
            modified = CDate(mFound(0)(2))
            mFound.RemoveAt(0)
            Return True
        End Function

        ''' <summary>"Mar 01 10:20" (this year, or last year when that would be ahead) or "Mar 01  2023".</summary>
        Private Shared Function ListDate(ByVal s As String) As Date
            Dim parts() As String = s.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            If parts(2).Contains(":") Then
                Dim d As Date = Date.ParseExact(parts(0) & " " & parts(1) & " " & Now.Year & " " & parts(2), "MMM d yyyy H:mm", inv)
                Return If(d > Now.AddDays(1), d.AddYears(-1), d)
            End If
            Return Date.ParseExact(parts(0) & " " & parts(1) & " " & parts(2), "MMM d yyyy", inv)
        End Function
    End Class

End Namespace
