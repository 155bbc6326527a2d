' Builds the matching TemplateFileBase for a local template path. A path whose parent folder ends
' in "MetaData" becomes a TemplateMetadataFile, and any other path becomes a TemplateFile that
' carries the copy-images flag. Existence and last write time come from the injected file
' abstraction. A missing item is built with no date, because the base constructor throws when a
' nonexistent file has one.
Imports DMPresLinkPPT.TemplateManagers
Imports DMVBLibB
Imports DMVBLibB.Interfaces
Imports DMVBLibB.Models

Namespace DMPresLinkPPT.TemplateManagers.TemplateFiles
Public Class TemplateFileFactory
    Implements ITemplateFileFactory

    Private ReadOnly _fileInfoAbstractions As IFileInfoAbstractions

    Public Sub New(ByVal fileInfoAbstractions As IFileInfoAbstractions)
        _fileInfoAbstractions = fileInfoAbstractions
    End Sub


    Public Function Create(ByVal clientPath As String, ByVal shouldCopyImages As Boolean) As TemplateFileBase Implements ITemplateFileFactory.Create
        ' This validation repeats the base constructor's checks, so a bad path fails before any
        ' file system call.
        If clientPath Is Nothing Then Throw New ArgumentNullException(NameOf(clientPath))
        If String.IsNullOrWhiteSpace(clientPath) Then
            Throw New ArgumentException($"The '{NameOf(clientPath)}' should not be whitespace.")
        End If

        Dim isMetadataPath = Me.IsMetadataPath(clientPath)
        ' A directory path also counts as existing here.
        Dim existsInClient = _fileInfoAbstractions.FileOrDirectoryExists(clientPath)
        If Not existsInClient Then
            If Not isMetadataPath Then
                Return New TemplateFile(clientPath, Nothing, existsInClient, shouldCopyImages)
            Else
                Return New TemplateMetadataFile(clientPath, Nothing, existsInClient)
            End If
        End If

        ' If the file time cannot be read, the date stays Nothing. ShouldDownloadFile then returns
        ' True for this item.
        Dim fileModifiedDate = GetFileLastWriteTimeOrNull(clientPath)
        If Not isMetadataPath Then
            Return New TemplateFile(clientPath, fileModifiedDate, existsInClient, shouldCopyImages)
        Else
            Return New TemplateMetadataFile(clientPath, fileModifiedDate, existsInClient)
        End If


    End Function

    Private Function GetFileLastWriteTimeOrNull(ByVal clientPath As String) As DateTime?
        Dim fileDetails As FileDateTimeInfo = Nothing
        If _fileInfoAbstractions.TryGetFileTime(clientPath, fileDetails) Then
            Return fileDetails.LastWriteTime
        End If

        Return Nothing
    End Function

    Private Function IsMetadataPath(ByVal path As String) As Boolean

        Dim strTemp = iFile.RaisePathLevel(path, 1)
        ' The EndsWith test is case-sensitive and matches any suffix, so "Metadata" fails but
        ' "OldMetaData" passes.
        If strTemp.TrimEnd("/"c).TrimEnd("\"c).EndsWith("MetaData") Then Return True

        Return False
    End Function

End Class
End Namespace
