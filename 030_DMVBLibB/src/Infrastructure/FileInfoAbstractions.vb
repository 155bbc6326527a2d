' Adapts the shared file utilities to IFileInfoAbstractions, so callers can check whether a path
' exists and read a file's three timestamps without touching the file system directly.
Imports EvtaTra.Utilities.FileInfoAbstractions
Imports DMVBLibB.Interfaces
Imports DMVBLibB.Models

Namespace Infrastructure
Public Class FileInfoAbstractions
    Implements IFileInfoAbstractions

    Public Function FileOrDirectoryExists(path As String) As Boolean Implements IFileInfoAbstractions.FileOrDirectoryExists
        Return iFile.FileExists(path)
    End Function

    Public Function TryGetFileTime(fileFullName As String, ByRef rFileDateTimeInfo As FileDateTimeInfo) As Boolean Implements IFileInfoAbstractions.TryGetFileTime
        Dim creationTime As DateTime, lastWriteTime As DateTime, lastAccessTime As DateTime
        ' On failure the out value is set to Nothing and False is returned, so callers must check
        ' the result first.
        If (Not mDOM.oFile.GetFileTime(fileFullName, creationTime, lastWriteTime, lastAccessTime)) Then
            rFileDateTimeInfo = Nothing
            Return False
        End If
        rFileDateTimeInfo = New FileDateTimeInfo(creationTime, lastWriteTime, lastAccessTime)
        Return True
    End Function
End Class
End Namespace
