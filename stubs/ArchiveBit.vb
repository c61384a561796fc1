' Stand-in for two members of the VB runtime's Microsoft.VisualBasic.FileSystem, GetAttr and SetAttr,
' for the archive bit only. Mono does not keep the Windows archive bit on Linux file systems
' (GetAttr never reports it and SetAttr does not store it), so a transmission model with
' UseBitArchive=1 would find no file. This module is in the global namespace of a referenced
' assembly, so src's unqualified GetAttr and SetAttr calls find it before the imported
' Microsoft.VisualBasic. It keeps the bit as Windows does: a file reports Archive while it has
' changed since the bit was last cleared. Clearing the bit records the file's last-write time in
' the extended attribute user.archive; setting it removes the record. Every other attribute goes to
' Microsoft.VisualBasic.FileSystem.
Imports System.IO
Imports System.Runtime.InteropServices

Public Module ArchiveBit
    Private Const RecordName As String = "user.archive"

    <DllImport("libc", SetLastError:=True)>
    Private Function getxattr(ByVal path As String, ByVal name As String, ByVal value As Byte(), ByVal size As IntPtr) As IntPtr
    End Function

    <DllImport("libc", SetLastError:=True)>
    Private Function setxattr(ByVal path As String, ByVal name As String, ByVal value As Byte(), ByVal size As IntPtr, ByVal flags As Integer) As Integer
    End Function

    <DllImport("libc", SetLastError:=True)>
    Private Function removexattr(ByVal path As String, ByVal name As String) As Integer
    End Function

    ''' <summary>The file's last-write time, as the record holds it.</summary>
    Private Function Stamp(ByVal file As String) As Byte()
        Return Text.Encoding.ASCII.GetBytes(IO.File.GetLastWriteTimeUtc(file).Ticks.ToString())
    End Function

    Public Function GetAttr(ByVal PathName As String) As FileAttribute
        Dim attributes As FileAttribute = Microsoft.VisualBasic.FileSystem.GetAttr(PathName) And Not FileAttribute.Archive
        Dim file As String = GBasic.GMDB.LocalPath(PathName)
        If Not IO.File.Exists(file) Then Return attributes
        Dim record(63) As Byte
        Dim length As Integer = getxattr(file, RecordName, record, New IntPtr(record.Length)).ToInt32()
        Dim current As Byte() = Stamp(file)
        If length = current.Length AndAlso record.Take(length).SequenceEqual(current) Then Return attributes
        Return attributes Or FileAttribute.Archive
    End Function

    Public Sub SetAttr(ByVal PathName As String, ByVal Attributes As FileAttribute)
        Microsoft.VisualBasic.FileSystem.SetAttr(PathName, Attributes)
        Dim file As String = GBasic.GMDB.LocalPath(PathName)
        If (Attributes And FileAttribute.Archive) <> 0 Then
            removexattr(file, RecordName)
        Else
            Dim current As Byte() = Stamp(file)
            If setxattr(file, RecordName, current, New IntPtr(current.Length), 0) <> 0 Then
                Throw New IOException("Cannot record the archive bit of " & PathName & " (errno " & Marshal.GetLastWin32Error() & ")")
            End If
        End If
    End Sub
End Module
