' Loads a data-transfer model from an ini file and moves the files it lists between local folders
' and the network share or a disk, either file by file or packed into one zip archive. Init turns
' each line of the Files section into an item. SearchLocalFiles or SearchRemoteFiles then expands
' those items into a concrete file collection, which the zip, send and receive routines walk.
' Archives store each file under a root word such as GPATH, so unzipping into the temporary folder
' and copying each root folder back rebuilds the tree on the receiving side. For the #GD model, a
' manifest holding the season and last update date travels beside the archive, and CheckReceive
' compares it with local data to decide whether to download.
Imports System.IO
Imports System.Reflection.MethodBase
Imports GBasicCS

Public Class GTransmissionModel
    ''' <summary>
    ''' Read from the ini Direction value; Init keeps EnableIndirectTransmission only for ETDirGD.
    ''' </summary>
    Public Enum ETransmissionDirection
        ETDirAll
        ETDirGD
        ETDirAD
    End Enum

    ''' <summary>
    ''' Message numbers handed to the error object together with MyDomain; they start at zero and
    ''' follow in declaration order.
    ''' </summary>
    Private Enum ELabel
        ESeasonNotValid = 0
        ENoFilesToSend
        EErrorSearchFiles
        EErrorZipFiles
        EErrorUnzipFiles
        EErrorModelIni
        EErrorKillFilename
        EErrorFileInUse
    End Enum

    ''' <summary>
    ''' Model codes are at most five characters because Init upper-cases the ini Code and cuts it to
    ''' five; WithManifest compares against MODEL_GD.
    ''' </summary>
    Public Const MODEL_GD As String = "#GD"
    Public Const MODEL_GARTICLE As String = "#GART"
    Public Const MODEL_PHOTO_CONTROL As String = "#PHOT"
    Public Const MODEL_CLIENT As String = "#CLI"
    Public Const MODEL_CLIENT_PHOTO As String = "#CLIP"
    Public Const MODEL_SUPERVISION As String = "#SUP"
    Public Const MODEL_PHOTO_MOREINFO As String = "#PHIC"
    Public Const MODEL_SUPERV_SKIBADGE As String = "#SUPB"

    ''' <summary>
    ''' Name of the work folder under GPath locally and under the GPath root on the network side, so
    ''' both sides share the same relative paths.
    ''' </summary>
    Private Const WORKTRANS As String = "Worktrans"
    Private Const MANIFEST_EXTENSION As String = ".manifest"


    ''' <summary>
    ''' Declared WithEvents so that each new GZip assigned here raises ZipRenameCallback into
    ''' Zip_ZipRenameCallback while files are packed.
    ''' </summary>
    Private WithEvents Zip As GBasic.GZip

    ''' <summary>
    ''' Substituted for the &lt;COMPANY&gt; macro in paths; set by Init.
    ''' </summary>
    Private _companyCode As String

    ''' <summary>
    ''' Holds one GTransmissionModelItem per line of the Files section, filled by Init through
    ''' DecodeLine in file order.
    ''' </summary>
    Private TMItems As New Collection

    ''' <summary>
    ''' Concrete files found by the last SearchLocalFiles or SearchRemoteFiles call; ZipFiles,
    ''' SendNetwork, ReceiveNetworkDirect and the rename callback all read it, so a search must run
    ''' before them.
    ''' </summary>
    Private collFiles As Collection

    Private Const MyDomain As Integer = 8

    Public Code As String
    Public Label As String
    Public Direction As ETransmissionDirection
    Public EnableTransDisk As Boolean
    Public EnableSendNetwork As Boolean
    Public EnableReceiveNetwork As Boolean
    Public EnableIndirectTransmission As Boolean
    Public EnablePlanning As Boolean
    Public CompactDataBase As Boolean
    Public MenuIndex As Short
    Public SecureReceiveNetwork As Boolean
    Public UseBitArchive As Boolean
    Public Hide As Boolean
    Public CodeAuthorizeSend As String
    Public CodeAuthorizeRecv As String
    Public UseValidation As Boolean
    Public AutoValidSendDisk As Boolean
    Public AutoValidSendNetwork As Boolean
    Public bUserModel As Boolean
    Public MenuLabel As String

    ''' <summary>
    ''' Builds G7Path\Model\DataTransfer\&lt;code&gt;.ini, so code "#GD" reads "#GD.ini"; returns
    ''' Nothing when the file is not accessible or any required ini key fails to read.
    ''' </summary>
    Public Shared Function GetTransmissionModelByCode(ByVal code As String, ByVal companyCode As String) As GTransmissionModel
        Dim tm As New GTransmissionModel
        Dim fullPath As String = Path.Combine(MyGBasic.G7Path, "Model\DataTransfer", code & ".ini")
        If Not tm.Init(fullPath, companyCode) Then
            Return Nothing
        Else
            Return tm
        End If
    End Function

    ''' <summary>
    ''' Only the #GD model sends and checks a manifest beside its archive.
    ''' </summary>
    Public ReadOnly Property WithManifest() As Boolean
        Get
            Return Code.Equals(MODEL_GD)
        End Get
    End Property

    Private ReadOnly Property WorkTransFolder() As String
        Get
            Return Path.Combine(MyGBasic.GPath, WORKTRANS)
        End Get
    End Property

    ''' <summary>
    ''' With Code "#GD" this gives "#GD.g7data", and the manifest name below becomes
    ''' "#GD.g7data.manifest".
    ''' </summary>
    Private ReadOnly Property ZipFileName() As String
        Get
            Return Code & ".g7data"
        End Get
    End Property

    Private ReadOnly Property ManifestFileName() As String
        Get
            Return ZipFileName & MANIFEST_EXTENSION
        End Get
    End Property

    Private ReadOnly Property ZipFullPath() As String
        Get
            Return Path.Combine(WorkTransFolder, ZipFileName)
        End Get
    End Property

    Private ReadOnly Property ManifestFullPath() As String
        Get
            Return Path.Combine(WorkTransFolder, ManifestFileName)
        End Get
    End Property

    ''' <summary>
    ''' The relative forms are passed with EPTGPath to TransNet, so the remote copy sits in
    ''' Worktrans under the remote GPath just as the local one sits under the local GPath.
    ''' </summary>
    Private ReadOnly Property ZipRelativePath() As String
        Get
            Return WORKTRANS & "\" & ZipFileName
        End Get
    End Property

    Private ReadOnly Property ManifestRelativePath() As String
        Get
            Return WORKTRANS & "\" & ManifestFileName
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the file is accessible, every Header read from Code through
    ''' UseValidation succeeds, the Files section is read, and each of its lines decodes. TMItems is
    ''' appended to, not cleared, so a second Init on the same object adds the lines again.
    ''' </summary>
    Public Function Init(ByVal strFile As String, ByVal companyCode As String) As Boolean
        Dim iLine As Short, iDirection As Short
        Dim objConfig As New GBasic.GConfig
        Dim aListType() As String = Nothing, aListFile() As String = Nothing
        Dim i As Short
        If Not MyGBasic.FileIsAccessible(strFile) Then Return False

        _companyCode = companyCode

        objConfig.Init(strFile)
        If objConfig.ReadString("Header", "Code", "", Code) Then
            ' "#clip" becomes "#CLIP"; a longer code keeps only its first five characters.
            Code = UCase(Microsoft.VisualBasic.Left(Code, 5))
            If objConfig.ReadString("Header", "Label", "", Label) Then
                If objConfig.ReadInteger("Header", "Direction", 0, iDirection) Then
                    Direction = CType(iDirection, ETransmissionDirection)
                    If objConfig.ReadBoolean("Header", "EnableTransDisk", True, EnableTransDisk) Then
                        If objConfig.ReadBoolean("Header", "EnableSendNetwork", True, EnableSendNetwork) Then
                            If objConfig.ReadBoolean("Header", "EnableReceiveNetwork", True, EnableReceiveNetwork) Then
                                If objConfig.ReadBoolean("Header", "EnableIndirectTransmission", False, EnableIndirectTransmission) Then
                                    If objConfig.ReadBoolean("Header", "EnablePlanning", True, EnablePlanning) Then
                                        If objConfig.ReadBoolean("Header", "CompactDataBase", True, CompactDataBase) Then
                                            ' The default 32767 is the largest Short value.
                                            If objConfig.ReadInteger("Header", "MenuIndex", 32767, MenuIndex) Then
                                                If objConfig.ReadBoolean("Header", "SecureReceiveNetwork", True, SecureReceiveNetwork) Then
                                                    If objConfig.ReadBoolean("Header", "UseBitArchive", False, UseBitArchive) Then
                                                        If objConfig.ReadBoolean("Header", "Hide", False, Hide) Then
                                                            If objConfig.ReadBoolean("Header", "UseValidation", False, UseValidation) Then
                                                                ' The results of these four reads are not checked,
                                                                ' so they never decide whether Init succeeds.
                                                                objConfig.ReadBoolean("Header", "AutoValidSendDisk", False, AutoValidSendDisk)
                                                                objConfig.ReadBoolean("Header", "AutoValidSendNetwork", True, AutoValidSendNetwork)

                                                                objConfig.ReadString("Header", "CodeAuthorizeSend", "", CodeAuthorizeSend)
                                                                objConfig.ReadString("Header", "CodeAuthorizeRecv", "", CodeAuthorizeRecv)
                                                                ' Each Files entry is rebuilt as "key=value" and
                                                                ' passed to DecodeLine; a rejected line makes Init
                                                                ' return False through DataError, and an unreadable
                                                                ' Files section also fails.
                                                                If objConfig.ReadSection("Files", iLine, aListType, aListFile) Then
                                                                    For i = 0 To iLine - 1
                                                                        If Not DecodeLine(aListType(i) & "=" & aListFile(i)) Then GoTo DataError
                                                                    Next
                                                                    If Direction <> ETransmissionDirection.ETDirGD Then EnableIndirectTransmission = False

                                                                    Return True
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

DataError:
        Return False
    End Function

    ''' <summary>
    ''' Parses one Files line of space- or tab-separated words, each written as name, name=value or
    ''' name="quoted value", into one item added to TMItems. For "file=GPATH\Data\A.mdb delete", the
    ''' first word gives field file with data "GPATH\Data\A.mdb", then field delete with no data,
    ''' producing an item with strFile set and bDelete True. A repeated name overwrites the earlier
    ''' value; an unknown name records EErrorModelIni and returns False without adding the item.
    ''' </summary>
    Private Function DecodeLine(ByVal strLineIni As String) As Boolean
        Dim iPosEqual As Integer, iPosSpace As Integer, iPosEndQuote As Integer
        Dim strField As String, strData As String
        Dim iData As Integer
        Dim objItem As New GTransmissionModelItem
        Dim objBString As New GBasic.GBString

        Dim strLine As String = strLineIni
        Do
            strLine = Trim(strLine)
            If strLine = "" Then Exit Do

            objBString.Value = strLine
            objBString.Replace(vbTab, " ")
            strLine = objBString.Value
            iPosSpace = InStr(strLine, " ")
            iPosEqual = InStr(strLine, "=")

            ' With no space left, the word runs to the end of the line, so the position just after
            ' the last character marks its end.
            If iPosSpace = 0 Then iPosSpace = Len(strLine) + 1
            ' An equals sign after the first space belongs to a later word, so the current word
            ' carries no value.
            If iPosEqual > iPosSpace Or iPosEqual = 0 Then
                strField = Microsoft.VisualBasic.Left(strLine, iPosSpace - 1)
                strData = ""
                strLine = Mid(strLine, iPosSpace + 1)
            Else
                strField = Microsoft.VisualBasic.Left(strLine, iPosEqual - 1)

                ' For a quoted value, the closing quote replaces the space as end marker and the
                ' start moves past the opening quote: dest="My Dir" yields My Dir without quotes,
                ' and parsing resumes after the closing quote. An unclosed quote takes the rest of
                ' the line.
                If Mid(strLine, iPosEqual + 1, 1) = """" Then
                    iPosEndQuote = InStr(iPosEqual + 2, strLine, """")
                    If iPosEndQuote = 0 Then iPosEndQuote = Len(strLine) + 1
                    iPosEqual = iPosEqual + 1
                    iPosSpace = iPosEndQuote
                End If

                ' Length between the '=' (or opening quote) and the end marker; zero or less, as
                ' in "file=", gives empty data.
                iData = iPosSpace - iPosEqual - 1
                If iData > 0 Then
                    strData = Mid(strLine, iPosEqual + 1, iData)
                Else
                    strData = ""
                End If
                strLine = Mid(strLine, iPosSpace + 1)
            End If

            Select Case LCase(strField)
                Case "file"
                    objItem.strFile = strData
                Case "dest"
                    objItem.strDestinationDir = strData
                Case "backup"
                    ' A trailing backslash is dropped so DoBackupDelete can join folder and file
                    ' name with one separator: "GPATH\Save\" becomes "GPATH\Save".
                    If Microsoft.VisualBasic.Right(strData, 1) = "\" Then strData = Microsoft.VisualBasic.Left(strData, Len(strData) - 1)
                    objItem.strBackupDir = strData
                    ' A backup entry also makes DoBackupDelete delete the source afterwards, so it
                    ' acts as a move.
                    objItem.bBackup = True
                Case "delete"
                    objItem.bDelete = True
                Case Else
                    GGlobal.GTI.Error.Init(GGlobal.MMessage, MyDomain, ELabel.EErrorModelIni, , "GTransmissionModel", "DecodeLine", Code & " <" & strField & "> " & strLineIni)
                    Return False
            End Select
        Loop
        TMItems.Add(objItem)
        Return True
    End Function

    ''' <summary>
    ''' Builds the Worktrans archive and, for #GD, its manifest for a later SendNetworkIndirect;
    ''' passing bSearchFiles False reuses the collection from an earlier search. The manifest is
    ''' deleted before zipping and written after the zip, so when every step succeeds a manifest
    ''' only stands beside a finished archive.
    ''' </summary>
    Public Function PrepareIndirect(Optional ByRef bSearchFiles As Boolean = True) As Boolean
        If Not bSearchFiles OrElse SearchLocalFiles() Then
            If MyGBasic.IsDestinationOK(MyGBasic.GPath, WorkTransFolder) Then
                If WithManifest Then
                    If Not GBasic.GBasicFile.DeleteFile(ManifestFullPath) Then Return False
                End If
                ' With bFloppyDisk False, ZipFiles neither clears archive bits nor applies backup
                ' or delete to the sources.
                If Not ZipFiles(ZipFullPath, False) Then Return False
                If WithManifest Then
                    ' The manifest records the local database's last update date and the active
                    ' season, which receivers compare against their own.
                    Dim manifest As GManifest = New GManifest With _
                                {.LastUpdateDate = MyGData.LastUpdateDate.Value,
                                .SeasonCode = MyGBasic.ActiveSeasonCode}
                    If Not manifest.Save(ManifestFullPath) Then Return False
                End If
                Return True
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Publishes what PrepareIndirect produced in the same order: remote manifest removed, archive
    ''' sent, manifest sent last, so a receiver that finds a manifest on the share finds the archive
    ''' already complete. The first failing step returns False and skips the rest.
    ''' </summary>
    Public Function SendNetworkIndirect() As Boolean
        If Not GGlobal.GTI.TransNet.IsDestinationOK(GDeclaration.EPathType.EPTGPath, "", WORKTRANS) Then
            Return False
        ElseIf WithManifest AndAlso Not GGlobal.GTI.TransNet.DeleteFile(GDeclaration.EPathType.EPTGPath, ManifestRelativePath) Then
            Return False
        ElseIf Not GGlobal.GTI.TransNet.SendFile(GDeclaration.EPathType.EPTGPath, ZipFullPath, ZipRelativePath, GTransNet.ECheckCopy.ECheckCopyNone, True) Then
            Return False
        ElseIf WithManifest AndAlso Not GGlobal.GTI.TransNet.SendFile(GDeclaration.EPathType.EPTGPath, ManifestFullPath, ManifestRelativePath, GTransNet.ECheckCopy.ECheckCopyNone, True) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Packs every file of collFiles into strZipFile. In disk mode each packed file then has its
    ''' archive bit cleared and its backup or delete applied; a failure there returns False even
    ''' though the archive already exists.
    ''' </summary>
    Private Function ZipFiles(ByVal strZipFile As String, ByVal bFloppyDisk As Boolean) As Boolean

        Dim strFileList As String = String.Empty
        Dim ret As Short
        Dim TMFile As GTransmissionModelFile

        ' Databases are disconnected so their files can be read while zipping. Every way out of
        ' this function reconnects them.
        DisconnectDataBases()

        ' The old archive is removed first; a failure jumps to EndError so the databases are still
        ' reconnected.
        If Not GBasic.GBasicFile.DeleteFile(strZipFile) Then GoTo EndError
        Dim item As String
        For Each TMFile In collFiles
            item = TMFile.LocalDir & "\" & TMFile.FileName
            ' Paths are quoted and space-separated, as in "C:\G\Data\A.mdb" "C:\G\Data\B.mdb", so
            ' names with spaces stay whole; they match the keys SearchLocalFiles gave collFiles.
            If strFileList <> "" Then strFileList = strFileList & " "
            strFileList = strFileList & """" & item & """"
        Next

        ' Assigning the WithEvents field hooks Zip_ZipRenameCallback to this instance, which sets
        ' the stored name of each file during ZIPFiles.
        Zip = New GBasic.GZip

        ' The active season code goes in as the first argument; UnzipFiles later compares the
        ' archive comment with the active season code.
        ret = Zip.ZIPFiles(MyGBasic.ActiveSeasonCode, strFileList, strZipFile, , bFloppyDisk)
        ' A return other than ZE_OK records EErrorZipFiles with the code and falls through to
        ' EndError.
        If ret <> ZE_OK Then
            GGlobal.GTI.Error.Init(GGlobal.MMessage, MyDomain, ELabel.EErrorZipFiles, , "GTransmissionModel", "ZipFiles", strZipFile & " - ret=" & ret)
        Else
            ' Only disk mode clears the archive bit and applies backup or delete here, and it does
            ' so for every file whatever UseBitArchive says.
            If bFloppyDisk Then
                For Each TMFile In collFiles
                    ResetBitArchive(TMFile.LocalDir & "\" & TMFile.FileName)
                    If Not DoBackupDelete(TMFile) Then GoTo EndError
                Next
            End If
            ConnectDataBases()
            Return True
        End If

EndError:

        ConnectDataBases()
        Return False

    End Function

    ''' <summary>
    ''' Searches local files, then writes the archive to Drive followed by "&lt;Code&gt;.g7data",
    ''' the same name ReceiveDisk reads.
    ''' </summary>
    Public Function SendDisk() As Boolean
        If Not SearchLocalFiles() Then Return False
        Return ZipFiles(MyGBasic.Drive & Code & ".g7data", True)
    End Function

    ''' <summary>
    ''' Copies each file of collFiles, as built by SearchLocalFiles, to its remote folder one at a
    ''' time. It stops at the first failure and returns False; files already sent, reset or deleted
    ''' stay that way.
    ''' </summary>
    Public Function SendNetwork() As Boolean
        Dim strLocalFile As String, strRemoteFile As String, TMFile As GTransmissionModelFile
        Dim bOK As Boolean = True
        Dim lastRemoteDir As String = String.Empty

        For Each TMFile In collFiles

            With TMFile
                strLocalFile = .LocalDir & "\" & .FileName
                strRemoteFile = .RemoteRelDir & "\" & .FileName

                ' The destination folder is checked only when it differs from the previous file's,
                ' so consecutive files in one folder check it once, and a folder that comes back
                ' after another is checked again.
                If .RemoteRelDir <> lastRemoteDir Then
                    lastRemoteDir = .RemoteRelDir
                    If Not GGlobal.GTI.TransNet.IsDestinationOK(.RemotePathType, "", .RemoteRelDir) Then
                        bOK = False : Exit For
                    End If
                End If

                ' For Access databases, a lock file left beside the remote copy is removed first;
                ' if it cannot be, the send stops with EErrorFileInUse.
                If UCase(Microsoft.VisualBasic.Right(strRemoteFile, 4)) = ".MDB" AndAlso Not CheckOverwriteMDB(.RemotePathType, strRemoteFile) Then
                    'En réseau, si écrasement mdb -> le supprimer au préalable => ldb erroné
                    GGlobal.GTI.Error.Init(GGlobal.MMessage, MyDomain, ELabel.EErrorFileInUse, , "GTransmissionModel", "SendNetwork", strRemoteFile)
                    Return False
                End If

                If Not GGlobal.GTI.TransNet.SendFile(.RemotePathType, strLocalFile, strRemoteFile, GTransNet.ECheckCopy.ECheckCopyNone, False) Then
                    bOK = False : Exit For
                End If

                ' Clearing the archive bit keeps the file out of the next UseBitArchive search
                ' until it changes again.
                If UseBitArchive Then ResetBitArchive(strLocalFile)

                ' Backup or delete runs only after that file was sent successfully.
                If Not DoBackupDelete(TMFile) Then
                    bOK = False : Exit For
                End If
            End With

        Next

        Return bOK
    End Function

    ''' <summary>
    ''' Swaps the last three characters for "LDB", so "Data\A.MDB" checks "Data\A.LDB"; returns True
    ''' when no such remote file exists or when its removal works.
    ''' </summary>
    Private Function CheckOverwriteMDB(ByVal PathType As GDeclaration.EPathType, ByVal RemoteFile As String) As Boolean
        Dim strLDB As String

        strLDB = RemoteFile.Substring(0, RemoteFile.Length - 3) & "LDB"
        If Not GGlobal.GTI.TransNet.IsFileExist(PathType, strLDB) Then Return True
        Return GGlobal.GTI.TransNet.DeleteFile(PathType, strLDB)
    End Function

    ''' <summary>
    ''' Errors are ignored, for example when the file has already been deleted.
    ''' </summary>
    Private Sub ResetBitArchive(ByVal strFile As String)
        On Error Resume Next
        SetAttr(strFile, GetAttr(strFile) And Not FileAttribute.Archive)
    End Sub

    ''' <summary>
    ''' Variant that reports failure; used before a download, where a file that cannot be removed
    ''' must stop the receive.
    ''' </summary>
    Private Function DeleteWorkTransFilesWithStatus() As Boolean
        If Not GBasic.GBasicFile.DeleteFile(ZipFullPath) Then Return False
        If WithManifest AndAlso Not GBasic.GBasicFile.DeleteFile(ManifestFullPath) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Cleanup that swallows errors; File.Delete does not treat a missing file as an error. Called
    ''' after every unzip and by CheckReceive.
    ''' </summary>
    Private Sub DeleteWorkTransFiles()
        Try
            File.Delete(ManifestFullPath)
        Catch
        End Try
        Try
            File.Delete(ZipFullPath)
            File.Delete(ManifestFullPath)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' UseValidation selects the archive route through Worktrans. Otherwise files are fetched one
    ''' by one with the databases disconnected, and they are reconnected even when the transfer
    ''' fails.
    ''' </summary>
    Public Function ReceiveNetwork(ByVal bBatch As Boolean) As Boolean
        If UseValidation Then
            Return ReceiveNetworkIndirect(bBatch)
        Else
            DisconnectDataBases()
            ReceiveNetwork = ReceiveNetworkDirect()
            ConnectDataBases()
        End If
    End Function

    ''' <summary>
    ''' Pending means a complete archive waits in Worktrans for import, for example through
    ''' ReceiveLocal with an empty path; after Fail or NothingToDo, CheckReceive clears Worktrans.
    ''' </summary>
    Public Enum CheckReceiveStatus
        Pending
        Fail
        NothingToDo
    End Enum

    ''' <summary>
    ''' Runs the check, then empties Worktrans on Fail and NothingToDo so the next call starts from
    ''' a fresh download; Pending leaves the files in place for import. A failure is logged with the
    ''' current error text.
    ''' </summary>
    Public Function CheckReceive() As CheckReceiveStatus
        Dim rc As CheckReceiveStatus = CheckReceive_()
        Select Case rc
            Case CheckReceiveStatus.Fail
                GGlobal.GTI.LogMessage(GGlobal.GTI.Error.ToString, True)
                DeleteWorkTransFiles()
            Case CheckReceiveStatus.NothingToDo
                DeleteWorkTransFiles()
        End Select
        GGlobal.TraceMsg(GBasicCS.TraceLevel.Info, "CheckReceive GD - status:{0}", rc)
        Return rc
    End Function

    ''' <summary>
    ''' Decides from the remote manifest whether the server holds newer data; the remote manifest is
    ''' downloaded beside the local one under a ".remote" name so both can be compared.
    ''' </summary>
    Private Function CheckReceive_() As CheckReceiveStatus
        ' Without validation and without a manifest there is nothing to compare.
        If Not UseValidation AndAlso Not WithManifest Then
            'Transmission GF/G sans validation
            Return CheckReceiveStatus.NothingToDo
        End If
        Dim remoteManifest As String = ManifestFullPath & ".remote"
        If Not GGlobal.GTI.TransNet.ReceiveFile(GDeclaration.EPathType.EPTGPath, remoteManifest, ManifestRelativePath, GTransNet.ECheckCopy.ECheckCopyNone) Then
            GGlobal.TraceMsg(GBasicCS.TraceLevel.Error, "CheckReceive GD - Error downloading remote manifest: {0}", MyGBasic.Error)
            ' When the share cannot be read, a complete earlier download still counts as Pending.
            If IsLocalDataAvailable() Then
                Return CheckReceiveStatus.Pending
            Else
                Return CheckReceiveStatus.Fail
            End If
        Else ' download ok
            Dim rXml As GManifest = GManifest.Load(remoteManifest)
            If rXml Is Nothing Then
                Return CheckReceiveStatus.Fail ' Invalid remote manifest
            End If
            GGlobal.TraceMsg(GBasicCS.TraceLevel.Verbose, "CheckReceive GD - Receive manifest OK - SeasonCode:{0} - LastUpdateDate:{1} - GData.LastUpdateDate:{2}", rXml.SeasonCode, rXml.LastUpdateDate, MyGData.LastUpdateDate.Value)
            ' A wrong season gives Fail, so CheckReceive clears Worktrans.
            If Not GTransNet.TestSeasonCode(rXml.SeasonCode) Then
                GGlobal.TraceMsg(GBasicCS.TraceLevel.Error, "CheckReceive GD - Wrong season in manifest:<{0}>", rXml.SeasonCode)
                Return CheckReceiveStatus.Fail
            End If
            ' date ok
            If rXml.LastUpdateDate = MyGData.LastUpdateDate.Value Then
                ' Rien à faire
                GGlobal.TraceMsg(GBasicCS.TraceLevel.Info, "CheckReceive GD - Data is up to date => nothing to do")
                ' Matching remote and database dates mean the data is current; only the temporary
                ' manifest is removed here, and CheckReceive clears the rest.
                GBasic.GBasicFile.DeleteFile(remoteManifest)
                Return CheckReceiveStatus.NothingToDo
            End If
            Dim lXml As GManifest = GManifest.Load(ManifestFullPath)
            If lXml IsNot Nothing Then
                GGlobal.TraceMsg(GBasicCS.TraceLevel.Verbose, "CheckReceive GD - Found local manifest - SeasonCode:{0} - LastUpdateDate:{1}", lXml.SeasonCode, lXml.LastUpdateDate)
            End If
            ' A missing local manifest or a different date means the server was refreshed since
            ' the last download.
            If lXml Is Nothing OrElse lXml.LastUpdateDate <> rXml.LastUpdateDate Then
                ' Le serveur a été remis à jour
                GGlobal.TraceMsg(GBasicCS.TraceLevel.Verbose, "CheckReceive GD - Downloading remote data")
                ' Worktrans is cleared first so File.Move finds no existing manifest, and the
                ' remote manifest becomes the local one before the archive is fetched. If the
                ' process stops during the archive download, the next call finds matching
                ' manifests and lets IsLocalDataAvailable decide instead of downloading again.
                DeleteWorkTransFiles()
                File.Move(remoteManifest, ManifestFullPath)
                If GGlobal.GTI.TransNet.ReceiveFile(GDeclaration.EPathType.EPTGPath, ZipFullPath, ZipRelativePath, GTransNet.ECheckCopy.ECheckCopyNone) Then
                    Return CheckReceiveStatus.Pending
                Else
                    GGlobal.TraceMsg(GBasicCS.TraceLevel.Error, "CheckReceive GD - Error downloading remote data: {0}", MyGBasic.Error)
                    ' After this Fail, CheckReceive deletes the new manifest as well, so the next
                    ' call downloads everything again.
                    Return CheckReceiveStatus.Fail
                End If
            Else
                ' Peut-être réception non terminée : vérifier fichiers présents
                GGlobal.TraceMsg(GBasicCS.TraceLevel.Verbose, "CheckReceive GD - Checking local data")
                ' The date is the same as last time, but the archive may not have finished
                ' arriving, so its presence and non-zero length decide.
                GBasic.GBasicFile.DeleteFile(remoteManifest)
                If IsLocalDataAvailable() Then
                    Return CheckReceiveStatus.Pending ' data avail, try import
                Else
                    Return CheckReceiveStatus.NothingToDo ' data not avail, wait for data
                End If
            End If
        End If
    End Function


    ''' <summary>
    ''' Full receive in one call: Worktrans is ensured and emptied, stopping if a file cannot be
    ''' removed; then the manifest and archive are downloaded, unpacked and applied, and Worktrans
    ''' is cleared whatever the result. Unlike CheckReceive, it does not compare dates.
    ''' </summary>
    Private Function ReceiveNetworkIndirect(ByVal bBatchMode As Boolean) As Boolean
        If Not MyGBasic.IsDestinationOK(MyGBasic.GPath, WorkTransFolder) Then Return False
        If Not DeleteWorkTransFilesWithStatus() Then Return False
        If Not GGlobal.GTI.TransNet.ReceiveFile(GDeclaration.EPathType.EPTGPath, ManifestFullPath, ManifestRelativePath, GTransNet.ECheckCopy.ECheckCopyNone) Then Return False
        If Not GGlobal.GTI.TransNet.ReceiveFile(GDeclaration.EPathType.EPTGPath, ZipFullPath, ZipRelativePath, GTransNet.ECheckCopy.ECheckCopyNone) Then Return False
        Dim ret As Boolean = UnzipFiles(ZipFullPath, bBatchMode)
        DeleteWorkTransFiles()
        Return ret
    End Function

    ''' <summary>
    ''' Indique si toutes les données nécessaires sont disponibles dans le répertoire de travail
    ''' </summary>
    Public Function IsLocalDataAvailable() As Boolean
        ' The manifest is required only for #GD; the archive must exist and be non-empty, so a
        ' zero-byte file left by a failed download gives False.
        If WithManifest AndAlso Not File.Exists(ManifestFullPath) Then Return False
        If Not File.Exists(ZipFullPath) Then Return False
        Try
            Dim zipInfo As New FileInfo(ZipFullPath)
            Return zipInfo.Length > 0
        Catch ex As Exception
            MyGBasic.Error.InitWithStringAndLog(GBasicCS.TraceLevel.Error, ex.ToString, Me.GetType.Name, GetCurrentMethod.Name)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Receives each file of the remote search straight into its local folder, or under Temp by
    ''' root word when SecureReceiveNetwork is set; in that case the Temp tree is then copied over
    ''' the real folders.
    ''' </summary>
    Private Function ReceiveNetworkDirect() As Boolean
        Dim strLocalFile As String, strRemoteFile As String, TMFile As GTransmissionModelFile

        Dim lastLocalDir As String = String.Empty

        ' Temp is emptied first so FinishSecureReceive copies only the files of this receive.
        MyGBasic.DeleteAllDirectory(MyGBasic.Temp)

        If Not SearchRemoteFiles() Then Return False

        For Each TMFile In collFiles
            With TMFile
                strLocalFile = .LocalDir & "\" & .FileName
                strRemoteFile = .RemoteRelDir & "\" & .FileName

                ' Each local folder is created once per run of consecutive files that share it.
                If .LocalDir <> lastLocalDir Then
                    lastLocalDir = .LocalDir
                    If Not (MyGBasic.MakePath(.LocalDir)) Then
                        ReceiveNetworkDirect = False
                        Exit Function
                    End If
                End If

                If Not GGlobal.GTI.TransNet.ReceiveFile(.RemotePathType, strLocalFile, strRemoteFile, GTransNet.ECheckCopy.ECheckCopyNone) Then
                    ReceiveNetworkDirect = False
                    Exit Function
                End If
            End With
        Next

        ' SearchRemoteFiles placed the files under Temp\<root word>, so they reach the real
        ' folders only here.
        If SecureReceiveNetwork Then
            If Not FinishSecureReceive() Then
                ReceiveNetworkDirect = False
                Exit Function
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' An empty path means the archive waiting in Worktrans, for example after CheckReceive
    ''' returned Pending; Worktrans is emptied afterwards whether or not the unpack succeeded.
    ''' </summary>
    Public Function ReceiveLocal(ByVal zipFile As String, ByVal bBatch As Boolean) As Boolean
        If String.IsNullOrEmpty(zipFile) Then zipFile = ZipFullPath
        Dim ret As Boolean = UnzipFiles(zipFile, bBatch)
        DeleteWorkTransFiles()
        Return ret
    End Function

    ''' <summary>
    ''' Reads "&lt;Code&gt;.g7data" from Drive, the name SendDisk writes.
    ''' </summary>
    Public Function ReceiveDisk() As Boolean
        Dim zipFile As String = MyGBasic.Drive & Code & ".g7data"
        Dim ret As Boolean = UnzipFiles(zipFile, False)
        DeleteWorkTransFiles()
        Return ret
    End Function

    ''' <summary>
    ''' Checks the archive, unpacks everything into an emptied Temp, and copies the root folders
    ''' into place. The databases are disconnected only from the unpack onward and are reconnected
    ''' on every path after that point.
    ''' </summary>
    Private Function UnzipFiles(ByVal ZipFile As String, ByVal bBatch As Boolean) As Boolean
        Dim strComment As String = String.Empty, ret As Short

        Zip = New GBasic.GZip
        If Not MyGBasic.FileIsAccessible(ZipFile) Then
            Return False
        End If

        If Not Zip.GetComment(ZipFile, strComment) Then
            GGlobal.GTI.Error.Init(GGlobal.MMessage, MyDomain, ELabel.EErrorUnzipFiles, , "GTransmissionModel", "ZipFiles", ZipFile & " - GetComment", """")
            Return False
        End If

        ' An empty active season skips the check; otherwise the archive comment must equal it
        ' exactly.
        If MyGBasic.ActiveSeasonCode <> "" And strComment <> MyGBasic.ActiveSeasonCode Then
            GGlobal.GTI.Error.Init(GGlobal.MMessage, MyDomain, ELabel.ESeasonNotValid, , "GTransmissionModel", "UnzipFiles", ZipFile)
            Return False
        End If

        DisconnectDataBases()
        MyGBasic.DeleteAllDirectory(MyGBasic.Temp)

        ' Unpacked entries keep their stored paths, so GPATH/Data/A.mdb lands at
        ' Temp\GPATH\Data\A.mdb, where CopyDirTrans finds it.
        ret = Zip.UnZIPFiles(ZipFile, MyGBasic.Temp, "*.*", , True, , bBatch)
        If ret <> UE_OK Then
            GGlobal.GTI.Error.Init(GGlobal.MMessage, MyDomain, ELabel.EErrorUnzipFiles, , "GTransmissionModel", "ZipFiles", ZipFile & " - ret=" & ret)
        Else
            If FinishSecureReceive() Then
                ConnectDataBases()
                Return True
            End If
        End If

        ConnectDataBases()
        Return False

    End Function

    ''' <summary>
    ''' Copies Temp\GPATH, Temp\G7PATH and Temp\GSHAREDPATH into their real roots in that order,
    ''' skipping absent folders. The first failing copy stops the chain and the function returns its
    ''' default False; files copied earlier stay.
    ''' </summary>
    Private Function FinishSecureReceive() As Boolean
        If CopyDirTrans("GPATH", MyGBasic.GPath) AndAlso
            CopyDirTrans("G7PATH", MyGBasic.G7Path) Then
            If CopyDirTrans("GSHAREDPATH", MyGData.GSharedPath) Then
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' With strCode "GPATH", the Temp\GPATH tree is copied over the GPath tree.
    ''' </summary>
    Private Function CopyDirTrans(ByVal strCode As String, ByVal strPath As String) As Boolean
        Dim strDir As String

        'On copie les répertoires s'ils existent
        strDir = MyGBasic.Temp & "\" & strCode

        If Not MyGBasic.DirIsAccessible(strDir) Then Return True

        'Copy the directories and the files.
        If Not CopyFilesAndDirectory(strDir, strPath) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Recursive copy that overwrites existing files and creates destination folders as needed. Any
    ''' exception is recorded with its message against destDir and returns False; earlier copies
    ''' stay.
    ''' </summary>
    Private Function CopyFilesAndDirectory(ByVal sourceDir As String, ByVal destDir As String) As Boolean
        Try
            ' Create the destination directory
            Directory.CreateDirectory(destDir)

            ' Get the files in the source directory and copy to the destination directory
            For Each sourceFilePath As String In Directory.GetFiles(sourceDir)
                Dim fi As New FileInfo(sourceFilePath)
                Dim targetFilePath As String = Path.Combine(destDir, fi.Name)
                ' Before an Access database is overwritten, its lock file is removed ("Base.MDB"
                ' checks "Base.ldb"); if that fails, EErrorFileInUse is recorded and the copy
                ' stops.
                If String.Compare(fi.Extension, ".mdb", True) = 0 Then
                    Dim targetLdbPath As String = Path.Combine(destDir, fi.Name.Remove(fi.Name.Length - fi.Extension.Length) & ".ldb")
                    If File.Exists(targetLdbPath) Then
                        Try
                            File.Delete(targetLdbPath)
                        Catch ex As Exception
                            GGlobal.GTI.Error.Init(GGlobal.MMessage, MyDomain, ELabel.EErrorFileInUse, , Me.GetType.Name, GetCurrentMethod.Name, targetFilePath)
                            Return False
                        End Try
                    End If
                End If
                File.Copy(sourceFilePath, targetFilePath, True)
            Next

            ' Recursion
            For Each sourceDirPath As String In Directory.GetDirectories(sourceDir)
                Dim di As New DirectoryInfo(sourceDirPath)
                If Not CopyFilesAndDirectory(sourceDirPath, Path.Combine(destDir, di.Name)) Then
                    Return False
                End If
            Next
        Catch ex As Exception
            GGlobal.GTI.Error.InitWithString(ex.Message, , Me.GetType.Name, GetCurrentMethod.Name, destDir)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Expands TMItems into collFiles from the remote side for a direct receive. Each item's file
    ''' path gives the remote root and relative folder; dest, when set, gives the local root and
    ''' folder, otherwise the same relative folder under the same root is used. Wildcard names are
    ''' listed on the share; a plain name is added without checking that it exists. Zero files
    ''' records ENoFilesToSend.
    ''' </summary>
    Public Function SearchRemoteFiles() As Boolean
        Dim i As Integer
        Dim TMItem As GTransmissionModelItem
        Dim strFile As String, strRemoteRelPath As String, strRemoteRelDir As String
        Dim RemotePathType As GDeclaration.EPathType, LocalPathType As GDeclaration.EPathType

        Dim strLocal As String = String.Empty
        Dim remoteRelFile As String = String.Empty

        collFiles = New Collection

        For Each TMItem In TMItems
            strFile = ReplaceMacroInAngleBrackets(TMItem.strFile)
            RemotePathType = SplitPath(strFile, strRemoteRelPath)
            MyGBasic.AnalyzePath(strRemoteRelPath, strRemoteRelDir, remoteRelFile)

            If TMItem.strDestinationDir <> "" Then
                strFile = ReplaceMacroInAngleBrackets(TMItem.strDestinationDir)
                LocalPathType = SplitPath(strFile, strLocal)
            Else
                strLocal = strRemoteRelDir
                LocalPathType = RemotePathType
            End If

            'we search always in the TEMP directory
            If SecureReceiveNetwork Then
                ' Secure receive places the local folder under Temp by root word, so GPATH\Data
                ' becomes Temp\GPATH\Data, the layout FinishSecureReceive copies from.
                strLocal = MyGBasic.Temp & "\" & GetMacroPath(LocalPathType) & "\" & strLocal
            Else
                strLocal = EvalPathTypeLocal(LocalPathType) & "\" & strLocal
            End If

            Dim bFirst As Boolean
            Dim TMFile As GTransmissionModelFile
            ' The found name is read back from remoteRelFile after each FindFirstFile or
            ' FindNextFile call, and ResetFind ends the listing before the next item.
            If InStr(remoteRelFile, "*") > 0 Or InStr(remoteRelFile, "?") > 0 Then
                bFirst = True
                Do
                    If bFirst Then
                        If GGlobal.GTI.TransNet.FindFirstFile(RemotePathType, strRemoteRelPath, remoteRelFile) Then
                            bFirst = False
                            i = i + 1
                            TMFile = New GTransmissionModelFile
                            TMFile.RemotePathType = RemotePathType
                            TMFile.FileName = remoteRelFile
                            TMFile.LocalDir = strLocal
                            TMFile.RemoteRelDir = strRemoteRelDir

                            collFiles.Add(TMFile)
                        Else
                            Exit Do
                        End If
                    Else
                        If GGlobal.GTI.TransNet.FindNextFile(remoteRelFile) Then
                            i = i + 1
                            TMFile = New GTransmissionModelFile
                            TMFile.RemotePathType = RemotePathType
                            TMFile.FileName = remoteRelFile
                            TMFile.LocalDir = strLocal
                            TMFile.RemoteRelDir = strRemoteRelDir

                            collFiles.Add(TMFile)
                        Else
                            Exit Do
                        End If
                    End If
                Loop
                GGlobal.GTI.TransNet.ResetFind()
            Else
                i = i + 1
                TMFile = New GTransmissionModelFile
                TMFile.RemotePathType = RemotePathType
                TMFile.FileName = remoteRelFile
                TMFile.LocalDir = strLocal
                TMFile.RemoteRelDir = strRemoteRelDir

                collFiles.Add(TMFile)
            End If
        Next

        ' i counts files across all items, starting from 0 as the Integer default.
        If i = 0 Then
            GGlobal.GTI.Error.Init(GGlobal.MMessage, MyDomain, ELabel.ENoFilesToSend, , "GTransmissionModel", "SearchFiles", Code)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Expands TMItems into collFiles from the local disk for sending. Here the file path of each
    ''' item names the local source, and dest, when set, names the remote root and folder; otherwise
    ''' the same relative folder is used remotely. Each file carries its backup folder, resolved to
    ''' a full local path, and the backup and delete flags. The databases are disconnected during
    ''' the search when CompactDataBase is set.
    ''' </summary>
    Public Function SearchLocalFiles() As Boolean
        Dim i As Integer
        Dim TMItem As GTransmissionModelItem
        Dim strFile As String, strLocal As String, strLocalDir As String, strRemoteRelDir As String
        Dim RemotePathType As GDeclaration.EPathType, LocalPathType As GDeclaration.EPathType

        Dim strRemoteRelFile As String = String.Empty, strLocalRelDir As String

        collFiles = New Collection
        If CompactDataBase Then DisconnectDataBases()

        Dim bOnlyFiles As Boolean
        Dim strDir As String
        Dim strItem As String
        Dim TMFile As GTransmissionModelFile
        Dim bTest As Boolean
        Dim strBackupDir As String
        For Each TMItem In TMItems
            strBackupDir = TMItem.strBackupDir
            If strBackupDir <> "" Then
                strBackupDir = ReplaceMacroInAngleBrackets(strBackupDir)
                strBackupDir = ReplaceMacroPathLocal(strBackupDir)
            End If

            strFile = ReplaceMacroInAngleBrackets(TMItem.strFile)
            RemotePathType = SplitPath(strFile, strLocalDir)
            MyGBasic.AnalyzePath(strLocalDir, strRemoteRelDir, strRemoteRelFile)

            If TMItem.strDestinationDir <> "" Then
                strFile = ReplaceMacroInAngleBrackets(TMItem.strDestinationDir)
                LocalPathType = SplitPath(strFile, strLocalRelDir)
            Else
                LocalPathType = RemotePathType
                strLocalRelDir = strRemoteRelDir
            End If

            ' The source folder is the root folder for the root word plus the relative folder, so
            ' GPATH\Data becomes GPath\Data.
            strDir = EvalPathTypeLocal(RemotePathType) & "\" & strRemoteRelDir

            ' Only wildcard names are enumerated with Dir; a plain name is taken as one file, and
            ' the loop leaves after it.
            bOnlyFiles = InStr(strRemoteRelFile, "*") > 0 Or InStr(strRemoteRelFile, "?") > 0
            strItem = strDir & "\" & strRemoteRelFile

            If bOnlyFiles Then
' Errors from Dir are ignored; the name is reset to "" first so a failed call ends the loop.
On Error Resume Next
                'Initialisation du Dir
                strRemoteRelFile = ""
                strRemoteRelFile = Dir(strItem)
On Error GoTo 0
            End If

            Do While strRemoteRelFile <> ""
                strLocal = strDir & "\" & strRemoteRelFile
                bTest = True

                If bOnlyFiles Then
                    ' Empty files matched by a wildcard are skipped; a plain name is not
                    ' size-checked.
                    bTest = (FileLen(strLocal) > 0)
                End If

                ' With UseBitArchive, only files whose archive bit is set are taken, meaning files
                ' changed since ResetBitArchive last cleared the bit.
                If bTest And UseBitArchive Then
                    bTest = ((GetAttr(strLocal) And FileAttribute.Archive) <> 0)
                End If

                If bTest Then
                    i = i + 1

                    TMFile = New GTransmissionModelFile
                    With TMFile
                        ' The fields named for the remote side receive the destination root and
                        ' relative folder, while LocalDir holds the source folder.
                        .RemotePathType = LocalPathType
                        .FileName = strRemoteRelFile
                        .LocalDir = strDir
                        .RemoteRelDir = strLocalRelDir

                        .BackupDir = strBackupDir
                        .bBackup = TMItem.bBackup
                        .bDelete = TMItem.bDelete

                    End With
                    ' The key is the full local path in upper case, with "\" for "/" as the zip
                    ' rename callback looks it up. Adding the same key twice raises an error, so
                    ' two Files lines must not match the same file.
                    collFiles.Add(TMFile, UCase(Replace(strLocal, "/", "\")))
                End If
                If Not bOnlyFiles Then Exit Do
On Error Resume Next
                strRemoteRelFile = ""
                strRemoteRelFile = Dir()
On Error GoTo 0
            Loop
        Next

        ' Reconnects what the search disconnected before the result is reported.
        If CompactDataBase Then ConnectDataBases()

        If i = 0 Then
            GGlobal.GTI.Error.Init(GGlobal.MMessage, MyDomain, ELabel.ENoFilesToSend, , "GTransmissionModel", "SearchFiles", Code)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Backup copies the source into BackupDir, creating the folder if needed, then deletes the
    ''' source; delete alone only deletes. The function returns its default False when the folder,
    ''' the copy or the deletion fails, and only a deletion failure records EErrorKillFilename. With
    ''' neither flag, it returns True without touching the file.
    ''' </summary>
    Private Function DoBackupDelete(ByVal TMFile As GTransmissionModelFile) As Boolean
        Dim strFileSource As String
        With TMFile

            strFileSource = .LocalDir & "\" & .FileName
            If .bBackup Then
                If Not MyGBasic.MakePath(.BackupDir) Then Exit Function
                If Not MyGBasic.CopyFile(strFileSource, .BackupDir & "\" & .FileName, True) Then Exit Function
            End If

            If .bBackup Or .bDelete Then
On Error Resume Next
                Kill(strFileSource)
                If Err().Number <> 0 Then
                    GGlobal.GTI.Error.Init(GGlobal.MMessage, MyDomain, ELabel.EErrorKillFilename, , "GTransmissionModel", "DoBackupDelete", strFileSource, Err().Description, Err().Number)
                    Exit Function
                End If
On Error GoTo 0
            End If
        End With
        Return True

    End Function

    ''' <summary>
    ''' Replaces each &lt;NAME&gt; with its value: COMPANY, SEASON, MODEL, DATE as yyyymmdd and TIME
    ''' as hhmmss, with names matched case-insensitively. "GPATH\Out\&lt;MODEL&gt;.dat" with Code
    ''' "#GD" becomes "GPATH\Out\#GD.dat". An unknown name, an empty "&lt;&gt;" or a "&lt;" without
    ''' a closing "&gt;" makes the whole result "".
    ''' </summary>
    Private Function ReplaceMacroInAngleBrackets(ByVal strIn As String) As String
        Dim Start As Integer
        Dim EndPos As Integer
        Dim strText As String
        Dim strNewText As String = String.Empty

        Do
            Start = InStr(strIn, "<")
            If Start = 0 Then
                strNewText = strNewText & strIn
                Exit Do
            End If
            If Start > 1 Then
                strNewText = strNewText & Microsoft.VisualBasic.Left(strIn, Start - 1)
            End If
            EndPos = InStr(Start + 1, strIn, ">")
            Dim iData As Integer
            iData = EndPos - Start - 1
            ' A missing '>' (EndPos 0) or adjacent brackets give iData of zero or less.
            If iData <= 0 Then
                Return ""
            Else
                strText = Mid(strIn, Start + 1, iData)
                strIn = Mid(strIn, EndPos + 1)
                Select Case UCase(strText)
                    Case "COMPANY"
                        strText = _companyCode
                    Case "SEASON"
                        strText = MyGBasic.ActiveSeasonCode
                    Case "MODEL"
                        strText = Code
                    Case "DATE"
                        strText = Microsoft.VisualBasic.Compatibility.VB6.Support.Format(Now, "yyyymmdd")
                    Case "TIME"
                        strText = Microsoft.VisualBasic.Compatibility.VB6.Support.Format(Now, "hhmmss")
                    Case Else
                        Return ""
                End Select
                strNewText = strNewText & strText
            End If
        Loop

        Return strNewText
    End Function

    ''' <summary>
    ''' Splits the leading root word from a path: "GPATH\Data\A.mdb" gives EPTGPath and
    ''' "Data\A.mdb", and G7PATH and GSHAREDPATH work the same way, case-insensitively. Any other
    ''' first segment, or no backslash at all, gives EPTAbsPath with the whole path. Empty input
    ''' leaves strRelPath "" and returns the enum's default value.
    ''' </summary>
    Private Function SplitPath(ByVal strPath As String, ByRef strRelPath As String) As GDeclaration.EPathType
        Dim k As Integer
        Dim strMacro As String

        strRelPath = ""
        If strPath <> "" Then
            k = InStr(strPath, "\")
            If k = 0 Then
                strMacro = ""
                strRelPath = strPath
            Else
                strMacro = UCase(Microsoft.VisualBasic.Left(strPath, k - 1))
                strRelPath = Mid(strPath, k + 1)
            End If
            Select Case strMacro
                Case "GPATH"
                    Return GDeclaration.EPathType.EPTGPath
                Case "G7PATH"
                    Return GDeclaration.EPathType.EPTG7Path
                Case "GSHAREDPATH"
                    Return GDeclaration.EPathType.EPTGSharedPath
                Case Else
                    SplitPath = GDeclaration.EPathType.EPTAbsPath
                    strRelPath = strPath
            End Select
        End If
    End Function

    ''' <summary>
    ''' Maps a root type to its local folder; G7PATH maps to GLocalPath here. Any other type,
    ''' absolute paths included, gives "".
    ''' </summary>
    Private Function EvalPathTypeLocal(ByVal PathType As GDeclaration.EPathType) As String
        Select Case PathType
            Case GDeclaration.EPathType.EPTGPath
                Return MyGBasic.GPath
            Case GDeclaration.EPathType.EPTG7Path
                Return MyGBasic.GLocalPath
            Case GDeclaration.EPathType.EPTGSharedPath
                Return MyGData.GSharedPath
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Inverse of the SplitPath root words; used both for the names stored in the archive and for
    ''' the Temp layout.
    ''' </summary>
    Private Function GetMacroPath(ByVal PathType As GDeclaration.EPathType) As String
        Select Case PathType
            Case GDeclaration.EPathType.EPTGPath
                Return "GPATH"
            Case GDeclaration.EPathType.EPTG7Path
                Return "G7PATH"
            Case GDeclaration.EPathType.EPTGSharedPath
                Return "GSHAREDPATH"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' "GPATH\Save" becomes GPath &amp; "\Save".
    ''' </summary>
    Private Function ReplaceMacroPathLocal(ByVal strFile As String) As String
        Dim strRelDir As String = String.Empty
        Dim PathType As GDeclaration.EPathType

        PathType = SplitPath(strFile, strRelDir)
        Return EvalPathTypeLocal(PathType) & "\" & strRelDir
    End Function

    ''' <summary>
    ''' GZip calls this for each file it packs. The file is looked up by its original path, with '/'
    ''' turned back to '\' and upper-cased to match the key from SearchLocalFiles, and the stored
    ''' name becomes the root word, remote relative folder and file name with '/' separators.
    ''' C:\G\Data\A.mdb with dest GPATH\Recv is stored as GPATH/Recv/A.mdb, so unzipping gives
    ''' Temp\GPATH\Recv\A.mdb, which FinishSecureReceive copies into GPath\Recv.
    ''' </summary>
    Private Sub Zip_ZipRenameCallback(ByRef ItemName As String, ByRef iDate As Integer, ByRef iTime As Integer, ByRef lAttrib As Integer, ByRef OrigItemName As String, ByRef rc As Integer) Handles Zip.ZipRenameCallback
        Dim BString = New GBasic.GBString
        BString.Value = OrigItemName
        BString.Replace("/", "\")
        Dim TMFile As GTransmissionModelFile
        TMFile = collFiles.Item(UCase(BString.Value))
        With TMFile
            BString.Value = GetMacroPath(.RemotePathType) & "\" & .RemoteRelDir & "\" & .FileName
        End With
        BString.Replace("\", "/")
        ItemName = BString.Value
    End Sub


    ''' <summary>
    ''' GD is always disconnected, GGC only when it uses Access. Collection and pending finalizers
    ''' are then forced so objects released by the disconnect are finalized before the files are
    ''' touched.
    ''' </summary>
    Private Sub DisconnectDataBases()
        GDataGDGlobal_definst.GD.DisconnectDB()
        If GGCLientGGCGlobal_definst.GGC.BaseType = GBasic.GDeclaration.EDBDriverType.EDBDTAccess Then
            GGCLientGGCGlobal_definst.GGC.DisconnectDB()
        End If
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Reverses DisconnectDataBases and returns the result of the GD reconnect, though the callers
    ''' here ignore it.
    ''' </summary>
    Private Function ConnectDataBases() As Boolean
        If GGCLientGGCGlobal_definst.GGC.BaseType = GBasic.GDeclaration.EDBDriverType.EDBDTAccess Then
            GGCLientGGCGlobal_definst.GGC.ConnectDB()
        End If
        Return MyGData.ConnectDB()
    End Function

End Class
