' Loads the saved delta metadata through the repository and returns it only when its stored folder
' URL still matches the requested path. On a mismatch, the stored metadata is cleared and Nothing
' is returned.
Imports EvtaTra.Utilities
Imports DMVBLibB

Namespace DMPresLinkPPT.TemplateManagers
Public Class DeltaMetadataService
    Implements IDeltaMetadataService

    Private ReadOnly _deltaMetadataRepository As IDeltaMetadataRepository
    Public Sub New(deltaMetadataRepository As IDeltaMetadataRepository)
        _deltaMetadataRepository = deltaMetadataRepository
    End Sub
    Public Function RetrieveAndValidateDeltaMetadata(metadataPath As String) As DeltaMetadata Implements IDeltaMetadataService.RetrieveAndValidateDeltaMetadata
        Dim result As DeltaMetadata = Nothing
        ' A retrieval error is only logged at debug level. Result then stays Nothing and still
        ' goes through the URL comparison below.
        Try
            result = _deltaMetadataRepository.RetrieveDeltaMetadata()
        Catch ex As Exception
            Logger.LogDebug("Failed to retrieve SharePoint template folder delta metadata.", ex)
        End Try

        If iString.AreUrlsEqual(result?.FolderFullUrl, metadataPath) Then
            Return result
        Else
            Logger.LogInfo("Since last template update, root path for updates was changed.")
            ' Clearing the stored metadata means a later call has no metadata to compare until new
            ' metadata is saved.
            _deltaMetadataRepository.ClearDeltaMetadata()
            Return Nothing
        End If
    End Function
End Class
End Namespace
