' Two plain data holders that describe the files of a transmission model: local, backup and remote
' locations plus delete and backup flags.
Imports GBasic

Class GTransmissionModelFile
    Public RemotePathType As GDeclaration.EPathType
    Public FileName As String
    Public LocalDir As String
    Public BackupDir As String
    Public RemoteRelDir As String
    Public bDelete As Boolean
    Public bBackup As Boolean
End Class

Class GTransmissionModelItem
    Public strFile As String
    Public strBackupDir As String
    Public strDestinationDir As String
    Public bDelete As Boolean
    Public bBackup As Boolean
End Class
