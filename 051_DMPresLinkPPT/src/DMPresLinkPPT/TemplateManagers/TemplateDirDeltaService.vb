' Gets the SharePoint template folder changes. It first tries an incremental query built from
' saved delta metadata (drive id, folder id and delta token), and falls back to a query by server
' path. The metadata route yields Nothing in two cases: when the metadata is missing or
' incomplete, or when the returned root folder URL no longer matches the configured updates path.
' In the second case it also clears the stored metadata, so the next run does not reuse it.
Imports EvtaTra.Utilities
Imports DMVBLibB
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace DMPresLinkPPT.TemplateManagers
Public Class TemplateDirDeltaService
    Implements ITemplateDirDeltaService

    Private ReadOnly _client As ISharePointOnlineClient
    Private ReadOnly _deltaMetadataRepository As IDeltaMetadataRepository
    Private ReadOnly _templatesFileLocations As DMVBLibB.Interfaces.ITemplatesFileLocations
    Private ReadOnly _templateSettings As ITemplateSettings

    Public Sub New(client As ISharePointOnlineClient, deltaMetadataRepository As IDeltaMetadataRepository, templatesFileLocations As DMVBLibB.Interfaces.ITemplatesFileLocations, templateSettings As ITemplateSettings)
        _client = client
        _deltaMetadataRepository = deltaMetadataRepository
        _templatesFileLocations = templatesFileLocations
        _templateSettings = templateSettings
    End Sub

    Public Async Function GetTemplateDirDeltaAsync(serverPath As String, deltaMetadata As DeltaMetadata, cancellationToken As Threading.CancellationToken) As Task(Of TemplateDirDelta) Implements ITemplateDirDeltaService.GetTemplateDirDeltaAsync
        ' Nothing here means the metadata route could not be used, so the path-based query below
        ' is the fallback.
        Dim deltaOrNull = Await GetTemplateDirDeltaWithMetadataOrNullAsync(deltaMetadata, cancellationToken)
        If deltaOrNull IsNot Nothing Then
            Return deltaOrNull
        End If

        Return Await GetTemplateDirDeltaWithServerTemplatePathAsync(serverPath, cancellationToken)
    End Function

    Private Async Function GetTemplateDirDeltaWithMetadataOrNullAsync(deltaMetadata As DeltaMetadata, cancellationToken As Threading.CancellationToken) As Task(Of TemplateDirDelta)
        ' When we have metadata, use deltaToken so we only retrieve changes to download
        ' Exception - when there is a change to the root path that downloads should retrieve from.
        '  in this case we will need to collect everything and compare all files against whatever is in
        '  local dir so need to start from basics.
        If deltaMetadata Is Nothing OrElse Not IsDeltaMetadataFilePopulated(deltaMetadata) Then
            Return Nothing
        End If


        Dim result = Await _client.GetTemplateDirDeltaAsync(
            deltaMetadata.DriveId,
            deltaMetadata.FolderId,
            If(_templateSettings.ShouldMirrorServer(), Nothing, deltaMetadata.DeltaToken),
            String.Empty,
            cancellationToken)

        ' The check runs after the call returns, because only the delta result carries the current
        ' root folder URL.
        If IsTemplateDeltaFolderUrlOutdated(result) Then
            Logger.LogInfo("Since the last template update, the server folder was renamed, moved, or deleted. This could also be caused by the root path for template updates being updated outside of the add-in.")
            _deltaMetadataRepository.ClearDeltaMetadata()
            Return Nothing
        End If

        Return result
    End Function

    Private Function IsTemplateDeltaFolderUrlOutdated(delta As TemplateDirDelta) As Boolean
        ' The comparison is against the configured updates path, not the URL stored in the
        ' metadata. This catches a folder that was renamed, moved or deleted on the server since
        ' the token was saved.
        Return Not iString.AreUrlsEqual(delta.GetRootFolderDriveItemOrNull?.FullUrl, _templatesFileLocations.UpdatesPresLinkTemplatesPath)
    End Function

    Private Shared Function IsDeltaMetadataFilePopulated(deltaMetadata As DeltaMetadata) As Boolean
        ' Only the two ids are required. The delta token is not checked, so a record with ids but
        ' a blank token still takes the incremental route.
        Return Not String.IsNullOrWhiteSpace(deltaMetadata.DriveId) AndAlso Not String.IsNullOrWhiteSpace(deltaMetadata.FolderId)
    End Function

    Private Async Function GetTemplateDirDeltaWithServerTemplatePathAsync(serverPath As String, cancellationToken As Threading.CancellationToken) As Task(Of TemplateDirDelta)
        ' An empty path here throws rather than returning an empty delta. A missing server path is
        ' therefore an error once the metadata route has already been skipped.
        If String.IsNullOrEmpty(serverPath) Then
            Throw New InvalidOperationException("Unable to get server template path.")
        End If
        ' Both token-like arguments are empty strings, unlike the metadata route, which may pass
        ' the saved token.
        Return Await _client.GetTemplateDirDeltaAsync(serverPath, String.Empty, String.Empty, cancellationToken)
    End Function


End Class
End Namespace
