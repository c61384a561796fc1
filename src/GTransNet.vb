' Moves files between this machine and a transmission destination, using e-mail, an FTP session or
' a plain copy to a network path as chosen by SelectDestination. SelectDestination must run first:
' it stores the configuration, clears the cached G7 path, sets the bMail and bFtp flags that every
' operation branches on, and opens the transport. Each public operation turns a path type and a
' relative path into a remote path through BuildPath, then dispatches, testing mail before FTP.
' FindFirstFile and FindNextFile share search state that ResetFind clears.
Imports GBasic
Imports GData
Imports System.Net.Mail
Imports System.Text
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility.VB6


Public Class GTransNet
    ''' <summary>
    ''' Sets how a network copy is verified: None accepts any copy, Size compares lengths only, and
    ''' FullCompare checks lengths and then contents.
    ''' </summary>
    Public Enum ECheckCopy
        ECheckCopyNone
        ECheckCopySize
        ECheckCopyFullCompare
    End Enum

    Public Enum ELabel
        ELRemoteSeasonNotValid
        ErrCompareFile
        ELSourcePathEqualDestPath
        ELMailSubject
        ELMailBody
    End Enum

    Private bInSession As Boolean
    ''' <summary>
    ''' FtpSession is filled by FtpMgr.CreateSession and is then used by every FTP operation until
    ''' CloseSession.
    ''' </summary>
    Private FtpMgr As New GFTPMgr
    Private FtpSession As GFTPSession
    Private bFtp As Boolean
    Private bMail As Boolean

    Private G7Path As String   'Sometimes different from \
    ''' <summary>
    ''' Holds the search state for non-FTP FindFirstFile and FindNextFile, and stays Nothing until
    ''' FindFirstFile runs.
    ''' </summary>
    Private DirectoryFind As GDirectory

    Private m_TC As GTransmissionConfig
    Private m_SendingCashDesk As GData.GCashDesk

    Public ReadOnly Property IsByMail As Boolean
        Get
            Return bMail
        End Get
    End Property

    ''' <summary>
    ''' Mail is chosen when the current transmission is ECTMail, and FTP follows the UseFTP setting.
    ''' The return value comes from BeginSession, so False means the FTP session could not be
    ''' opened.
    ''' </summary>
    Public Function SelectDestination(ByVal TC As GTransmissionConfig, ByVal SendingCashDesk As GData.GCashDesk) As Boolean
        m_TC = TC
        m_SendingCashDesk = SendingCashDesk
        bFtp = TC.UseFTP.Value
        bMail = TC.Current = GDeclaration.ECurrentTransmission.ECTMail
        ResetPaths
        Return BeginSession
    End Function

    ''' <summary>
    ''' Mail returns True at once. Over FTP, a session is tried up to six times, 5 seconds apart,
    ''' but retries happen only for a modem link that failed; every other case stops after the first
    ''' try. Without FTP on a modem link, up to six probes look for a subdirectory under the network
    ''' path, and their outcome does not change the returned True.
    ''' </summary>
    Private Function BeginSession() As Boolean
        Dim i As Short
        Dim res As Boolean
        Dim find As New GDirectory
        Dim dirname As String = String.Empty
        Dim bModem As Boolean = (m_TC.Current = GDeclaration.ECurrentTransmission.ECTModem)

        res = True
        If bMail Then
            Return True
        End If

        If bFtp Then
            FtpMgr.PassiveMode = bFTPPassiveMode
            For i = 1 To 6  'MAX 6 session java
                If i <> 1 Then
                    GBasicGBGlobal_definst.GB.FSystem.Sleep(5000)
                End If
                res = FtpMgr.CreateSession(m_TC.NetworkPath.Value, m_TC.UserModem.Value, m_TC.Password.Value, FtpSession)
                If Not bModem OrElse res Then
                    Exit For
                End If
            Next
        Else
            If bModem Then
                'test path
                For i = 1 To 6
                    If i <> 1 Then
                        GBasicGBGlobal_definst.GB.FSystem.Sleep(5000)
                    End If
                    find.Root = m_TC.NetworkPath.Value
                    If find.FindFirstSubDirectory(dirname) Then
                        Exit For
                    End If
                Next
            End If
        End If
        Return res
    End Function

    Public Sub CloseSession()
        If bFtp Then
            FtpMgr.CloseAllSessions()
        End If
    End Sub

    ''' <summary>
    ''' Mail cannot read the remote side, so the local active season is returned instead. Otherwise
    ''' GSeason.ini is copied from the remote INI folder into the temp folder and its Season/Code
    ''' entry is read; if the copy fails, the function returns its default False.
    ''' </summary>
    Private Function GetRemoteSeason(ByRef SeasonCode As String) As Boolean
        If bMail Then
            SeasonCode = GBasicGBGlobal_definst.GB.ActiveSeasonCode
            Return True
        Else
            Dim c As New GConfig
            Dim filename As String = GBasicGBGlobal_definst.GB.ConcatDirectoryFile(GBasicGBGlobal_definst.GB.FSystem.GetTempDir(), "GSeason.ini")

            If ReceiveFile(GDeclaration.EPathType.EPTGPath, filename, "INI\GSeason.ini") Then
                c.bUseOpenFile = True
                c.Init(filename)
                Return c.ReadString("Season", "Code", "", SeasonCode, True)
            End If
        End If
    End Function

    ''' <summary>
    ''' If the remote season cannot be read, bSeasonOptional decides the result, which lets a
    ''' missing GSeason.ini pass.
    ''' </summary>
    Public Function TestSeason(Optional ByVal bSeasonOptional As Boolean = False) As Boolean
        Dim SeasonCode As String = String.Empty

        If Not GetRemoteSeason(SeasonCode) Then
            Return bSeasonOptional
        End If

        Return TestSeasonCode(SeasonCode)
    End Function

    ''' <summary>
    ''' Passes when no local season is active or the two codes match. For example, an active "A1"
    ''' against a remote "B2" logs ELRemoteSeasonNotValid and returns False.
    ''' </summary>
    Public Shared Function TestSeasonCode(ByVal seasonCode As String) As Boolean
        If Not (MyGBasic.ActiveSeasonCode = "" Or seasonCode = MyGBasic.ActiveSeasonCode) Then
            GTI.Error.Init(MMessage, 12, ELabel.ELRemoteSeasonNotValid, GBasic.GDeclaration.EErrorLevel.ErrorLevelError, "GTransGlobal", "TestSeason", seasonCode, "", 0, "")
            TestSeasonCode = False
        Else
            TestSeasonCode = True
        End If
    End Function

    ''' <summary>
    ''' Check and useTempFileName affect only the network copy; mail sends LocalFile as an
    ''' attachment.
    ''' </summary>
    Public Function SendFile(ByVal PathType As GDeclaration.EPathType, ByVal LocalFile As String, ByVal RemoteFile As String, _
            ByVal Check As ECheckCopy, ByVal useTempFileName As Boolean) As Boolean
        RemoteFile = BuildPath(PathType, RemoteFile)
        If bMail Then
            Return SendFileByMail(LocalFile, RemoteFile)
        ElseIf bFtp Then
            Return FtpSession.SendFile(LocalFile, RemoteFile)
        Else
            Return CopyFileWithCompare(LocalFile, RemoteFile, Check, useTempFileName)
        End If
    End Function

    ''' <summary>
    ''' Mail cannot fetch files and always returns False. A network receive copies remote to local
    ''' without a temporary name.
    ''' </summary>
    Public Function ReceiveFile(ByVal PathType As GDeclaration.EPathType, ByVal LocalFile As String, ByVal RemoteFile As String, _
                        Optional ByVal Check As ECheckCopy = ECheckCopy.ECheckCopyNone) As Boolean
        RemoteFile = BuildPath(PathType, RemoteFile)
        If bMail Then
            Return False
        ElseIf bFtp Then
            Return FtpSession.ReceiveFile(LocalFile, RemoteFile)
        Else
            Return CopyFileWithCompare(RemoteFile, LocalFile, Check, False)
        End If
    End Function

    ''' <summary>
    ''' In mail mode nothing is deleted, and True is returned so callers treat the cleanup as done.
    ''' </summary>
    Public Function DeleteFile(ByVal PathType As GDeclaration.EPathType, ByVal RemoteFile As String) As Boolean
        RemoteFile = BuildPath(PathType, RemoteFile)
        Dim f As New GBasicFile
        If bMail Then
            Return True
        ElseIf bFtp Then
            Return FtpSession.DeleteFile(RemoteFile)
        Else
            f.Path = RemoteFile
            Return f.Delete
        End If
    End Function

    Public Function IsDirectoryExist(ByVal PathType As GDeclaration.EPathType, ByVal RemotePath As String) As Boolean
        RemotePath = BuildPath(PathType, RemotePath)
        If bMail Then
            Return False
        ElseIf bFtp Then
            Return FtpSession.IsDirectoryExist(RemotePath)
        Else
            Return GBasicGBGlobal_definst.GB.DirIsAccessible(RemotePath, True)
        End If
    End Function

    Public Function IsDestinationOK(ByVal PathType As GDeclaration.EPathType, ByVal Root As String, ByVal DestinationPath As String) As Boolean
        Root = BuildPath(PathType, Root)
        DestinationPath = BuildPath(PathType, DestinationPath)
        If bMail Then
            Return True
        ElseIf bFtp Then
            Return FtpSession.IsDestinationOK(Root, DestinationPath)
        Else
            Return GBasicGBGlobal_definst.GB.IsDestinationOK(Root, DestinationPath)
        End If
    End Function

    ''' <summary>
    ''' Forces the next EPTG7Path lookup to probe the newly selected destination.
    ''' </summary>
    Private Sub ResetPaths()
        G7Path = ""
    End Sub

    ''' <summary>
    ''' Puts the root for PathType in front of RelPath and adds a backslash when the root lacks one.
    ''' Over FTP, "INI\GSeason.ini" becomes "\INI\GSeason.ini". On the network with NetworkPath
    ''' "\\srv\share", it becomes "\\srv\share\INI\GSeason.ini". An empty RelPath returns the root
    ''' alone. The G7 root is probed once and kept in G7Path until ResetPaths.
    ''' </summary>
    Private Function BuildPath(ByVal PathType As GDeclaration.EPathType, ByVal RelPath As String) As String
        Dim newpath As String = String.Empty

        If bFtp Then
            Select Case PathType
                Case GDeclaration.EPathType.EPTAbsPath
                Case GDeclaration.EPathType.EPTGPath, GDeclaration.EPathType.EPTGSharedPath
                    newpath = "\"
                Case GDeclaration.EPathType.EPTG7Path
                    If G7Path = "" Then
                        G7Path = GetRemoteG7PathFtp()
                    End If
                    newpath = G7Path
            End Select
        Else
            Select Case PathType
                Case GDeclaration.EPathType.EPTGPath, GDeclaration.EPathType.EPTGSharedPath
                    newpath = m_TC.NetworkPath.Value
                Case GDeclaration.EPathType.EPTG7Path
                    If G7Path = "" Then
                        G7Path = GetRemoteG7PathNet()
                    End If
                    newpath = G7Path
                Case GDeclaration.EPathType.EPTAbsPath
            End Select
        End If

        If RelPath = "" Then
            BuildPath = newpath
        Else
            If Right(newpath, 1) <> "\" Then
                newpath = newpath & "\"
            End If
            BuildPath = newpath & RelPath
        End If
    End Function

    ''' <summary>
    ''' Over FTP the call goes to the session if one exists; otherwise DirectoryFind is dropped, so
    ''' FindNextFile cannot go on with the old search.
    ''' </summary>
    Public Sub ResetFind()
        If bFtp Then
            If Not FtpSession Is Nothing Then
                FtpSession.ResetFind()
            End If
        Else
            DirectoryFind = Nothing
        End If
    End Sub

    ''' <summary>
    ''' On the network, RemotePath is split into a folder and a file pattern, where an empty pattern
    ''' means "*.*", and the GDirectory search is kept for FindNextFile. Returns True with the first
    ''' match in FileName, and returns False when nothing matches or in mail mode.
    ''' </summary>
    Public Function FindFirstFile(ByVal PathType As GDeclaration.EPathType, ByVal RemotePath As String, ByRef FileName As String) As Boolean
        Dim file As GBasicFile
        Dim i As Integer
        Dim d As Date
        Dim RemoteFolder As String = String.Empty
        Dim RemoteFile As String = String.Empty
        RemotePath = BuildPath(PathType, RemotePath)
        DirectoryFind = New GDirectory

        If bMail Then
            Return False    'n/a dans ce cas
        ElseIf bFtp Then
            Return FtpSession.FindFirstFile(RemotePath, FileName, i, d)
        Else
            GBasicGBGlobal_definst.GB.AnalyzePath(RemotePath, RemoteFolder, RemoteFile)
            If RemoteFile = "" Then
                RemoteFile = "*.*"
            End If
            DirectoryFind.Root = RemoteFolder
            file = DirectoryFind.FindFirstFile(RemoteFile)
            If Not file Is Nothing Then
                FileName = file.GetName()
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' On the network, FindFirstFile must be called first, because only that call sets
    ''' DirectoryFind.
    ''' </summary>
    Public Function FindNextFile(ByRef FileName As String) As Boolean
        If bMail Then
            Return False    'N/A 
        ElseIf bFtp Then
            Dim dummy As Integer
            Dim dummy2 As Date
            Return FtpSession.FindNextFile(FileName, dummy, dummy2)
        Else
            Dim file As GBasicFile
            file = DirectoryFind.FindNextFile()
            If Not file Is Nothing Then
                FileName = file.GetName()
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Starts a search on GTI.TransNet for the exact name, then resets that object's search at
    ''' once.
    ''' </summary>
    Public Function IsFileExist(ByVal PathType As GDeclaration.EPathType, ByVal RemoteFile As String) As Boolean
        Dim res As Boolean
        Dim FoundFile As String = String.Empty
        res = GTI.TransNet.FindFirstFile(PathType, RemoteFile, FoundFile)
        GTI.TransNet.ResetFind()
        Return res
    End Function

    ''' <summary>
    ''' Writes an empty local file named from the current time, such as TT140509.txt at 14:05:09,
    ''' then looks for it under the remote G path. If it is found, both paths point to the same
    ''' folder, so ELSourcePathEqualDestPath is logged and False is returned. Any exception counts
    ''' as not equal and returns True.
    ''' </summary>
    Public Function TestPathNotEqualGPath() As Boolean
        If bMail Then
            Return True
        End If

        Try
            Dim filename As String = "TT" & Support.Format(Now(), "hhnnss") & ".txt"
            Dim filenamelong As String = GBasicGBGlobal_definst.GB.GPath & "\" & filename

            Dim std As New StreamWriter(filenamelong, False, Encoding.Unicode)
            std.Close()


            Dim res As Boolean = Not IsFileExist(GDeclaration.EPathType.EPTGPath, filename)
            If Not res Then
                GTI.Error.Init(MMessage, 12, ELabel.ELSourcePathEqualDestPath, GBasic.GDeclaration.EErrorLevel.ErrorLevelError, _
                                 "GTransNet", "TestPathEqualGPath", "", "", 0, "")
            End If

            Kill(filenamelong)

            Return res

        Catch ex As Exception

            Return True

        End Try

    End Function

    ''' <summary>
    ''' With useTempFilename, the copy goes to destfile &amp; ".temp" and is renamed only after
    ''' CompareFile passes; destfile is deleted first because File.Move fails when the target
    ''' exists. Without it, the copy overwrites destfile directly, and a failed comparison deletes
    ''' destfile itself. The one-argument DeleteFile is the private overload, which ignores errors.
    ''' </summary>
    Private Function CopyFileWithCompare(ByVal srcfile As String, ByVal destfile As String, ByVal CheckCopy As ECheckCopy, ByVal useTempFilename As Boolean) As Boolean
        Dim tempfile As String
        If useTempFilename Then
            DeleteFile(destfile)
            tempfile = destfile & ".temp"
        Else
            tempfile = destfile
        End If

        'try copy
        Try
            System.IO.File.Copy(srcfile, tempfile, True)
        Catch ex As Exception
            GTI.Error.InitWithString(ex.Message, GBasic.GDeclaration.EErrorLevel.ErrorLevelWarning, Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, tempfile, "", 0, "")
            Return False
        End Try
        'compare
        If Not CompareFile(srcfile, tempfile, CheckCopy) Then
            DeleteFile(tempfile)
            Return False
        End If
        'rename
        If useTempFilename Then
            Try
                System.IO.File.Move(tempfile, destfile)
            Catch ex As Exception
                DeleteFile(tempfile)
                GTI.Error.InitWithString(ex.Message, GBasic.GDeclaration.EErrorLevel.ErrorLevelWarning, Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name, destfile, "", 0, "")
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Discards any exception, so a missing or locked file goes unreported.
    ''' </summary>
    Private Sub DeleteFile(ByVal filename As String)
        Try
            System.IO.File.Delete(filename)
        Catch ex As Exception
        End Try
    End Sub

    Private Function CompareFile(ByVal file1 As String, ByVal file2 As String, ByVal Method As ECheckCopy) As Boolean
        Select Case Method
            Case ECheckCopy.ECheckCopySize
                Return CompareFileSize(file1, file2)
            Case ECheckCopy.ECheckCopyFullCompare
                Return CompareFileBinary(file1, file2)
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Files of different length fail through CompareFileSize. Files of equal length are read in
    ''' chunks of at most 8 MiB and compared as raw strings; for example, a 20 MiB file is read as
    ''' 8, 8 and 4 MiB. The first differing chunk logs ErrCompareFile and returns False. On an I/O
    ''' error, the handler logs the error text, closes any handle whose number is above zero, and
    ''' returns False.
    ''' </summary>
    Private Function CompareFileBinary(ByVal file1 As String, ByVal file2 As String) As Boolean

        If CompareFileSize(file1, file2) Then
            On Error GoTo l0

            Dim MaxLen As Integer = FileLen(file1)
            Dim ToReadLen As Integer
            Dim file1Num As Integer = FreeFile()
            FileOpen(file1Num, file1, OpenMode.Binary, OpenAccess.Read)
            Dim file2Num As Integer = FreeFile()
            FileOpen(file2Num, file2, OpenMode.Binary, OpenAccess.Read)
            Dim sb1 As String
            Dim sb2 As String
            Dim bResult As Boolean = True
            While MaxLen <> 0
                ToReadLen = MaxLen
                If ToReadLen > (8 * 1024 * 1024) Then
                    ToReadLen = 8 * 1024 * 1024
                End If
                sb1 = InputString(file1Num, ToReadLen)
                sb2 = InputString(file2Num, ToReadLen)

                If StrComp(sb1, sb2, CompareMethod.Binary) <> 0 Then
                    GTI.Error.Init(MMessage, 12, ELabel.ErrCompareFile, GBasic.GDeclaration.EErrorLevel.ErrorLevelWarning, "GTransNet", "CompareFileBinary", file1 & " - " & file2, "", 0, "")
                    bResult = False
                    Exit While
                End If

                MaxLen -= ToReadLen
            End While
            FileClose(file1Num)
            FileClose(file2Num)
            Return bResult
l0:
            GTI.Error.Init(MMessage, 12, ELabel.ErrCompareFile, GBasic.GDeclaration.EErrorLevel.ErrorLevelWarning, "GTransNet", "CompareFileBinary", file1 & " - " & file2, Err.Description, Err.Number, "")
            If file1Num > 0 Then FileClose(file1Num)
            If file2Num > 0 Then FileClose(file2Num)
        End If
    End Function

    ''' <summary>
    ''' Different lengths log ErrCompareFile and give False. An error while reading either length,
    ''' such as a missing file, logs its description and also gives False.
    ''' </summary>
    Private Function CompareFileSize(ByVal file1 As String, ByVal file2 As String) As Boolean
        On Error GoTo l0

        Dim res As Boolean = (FileLen(file1) = FileLen(file2))

        If Not res Then
            GTI.Error.Init(MMessage, 12, ELabel.ErrCompareFile, GBasic.GDeclaration.EErrorLevel.ErrorLevelWarning, "GTransNet", "CompareFileSize", file1 & " - " & file2, "", 0, "")
        End If
        Return res

l0:
        GTI.Error.Init(MMessage, 12, ELabel.ErrCompareFile, GBasic.GDeclaration.EErrorLevel.ErrorLevelWarning, "GTransNet", "CompareFileSize", file1 & " - " & file2, Err.Description, Err.Number, "")

    End Function

    ''' <summary>
    ''' For a UNC path, the part up to the third backslash is kept and "Geski7" is added, with
    ''' "C\Geski7" used when that folder is not reachable. So "\\srv\data\trans" gives
    ''' "\\srv\Geski7" or "\\srv\C\Geski7". Any other path is returned unchanged.
    ''' </summary>
    Private Function GetRemoteG7PathNet() As String
        Dim BasePath, FirstLevel, FullPath As String

        BasePath = m_TC.NetworkPath.Value

        '\\
        If Left(BasePath, 2) = "\\" Then
            Dim pos As Integer = InStr(3, BasePath, "\")
            FirstLevel = Left(BasePath, pos)  '\\RemoteMc\ JUST one \
            FullPath = FirstLevel + "Geski7"
            If Not GBasicGBGlobal_definst.GB.DirIsAccessible(FirstLevel + "Geski7", True) Then
                FullPath = FirstLevel + "C\Geski7"
            End If
        Else
            FullPath = BasePath
        End If
        GetRemoteG7PathNet = FullPath
    End Function

    Private Function GetRemoteG7PathFtp() As String
        If FtpSession.IsDirectoryExist("\geski7") Then
            GetRemoteG7PathFtp = "\geski7"
        Else
            GetRemoteG7PathFtp = "\"
        End If
    End Function

    ''' <summary>
    ''' The recipient is the network path value, and the sender and SMTP settings come from
    ''' GTI.ConfigMail. The port is set only when it is 0 or above, and credentials only when a
    ''' login or password is given. A failure logs the full exception text and returns False; the
    ''' message and client are disposed either way.
    ''' </summary>
    Private Function SendFileByMail(ByVal LocalFile As String, ByVal RemoteFile As String) As Boolean
        Dim _mm As MailMessage = Nothing
        Dim sc As SmtpClient = Nothing

        Try
            _mm = New MailMessage(GTI.ConfigMail.Sender, m_TC.NetworkPath.Value)

            _mm.Subject = MMessage.FindMessage(12, ELabel.ELMailSubject) + " - " + m_SendingCashDesk.Label.Value
            _mm.Body = MMessage.FindMessage(12, ELabel.ELMailBody) + " : " + m_SendingCashDesk.Label.Value

            _mm.Attachments.Add(New Attachment(LocalFile))

            sc = New SmtpClient(GTI.ConfigMail.SmtpServer)

            If GTI.ConfigMail.SmtpPort >= 0 Then
                sc.Port = GTI.ConfigMail.SmtpPort
            End If

            If GTI.ConfigMail.SmtpLogin <> "" Or GTI.ConfigMail.SmtpPassword <> "" Then
                sc.Credentials = New Net.NetworkCredential(GTI.ConfigMail.SmtpLogin, GTI.ConfigMail.SmtpPassword)
            End If

            sc.EnableSsl = GTI.ConfigMail.UseSSL

            sc.Send(_mm)

        Catch ex As Exception
            GTI.Error.InitWithString(ex.ToString(), GBasic.GDeclaration.EErrorLevel.ErrorLevelWarning, _
                                    Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, m_TC.NetworkPath.Value, "", 0, "")
            Return False
        Finally
            If Not _mm Is Nothing Then
                _mm.Dispose()
            End If
            If Not sc Is Nothing Then
                sc.Dispose()
            End If
        End Try

        Return True
    End Function
End Class
