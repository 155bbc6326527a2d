' Immutable SharePoint drive id, folder id, folder URL and delta token that
' DeltaMetadataRepository persists as JSON under the JsonProperty keys.
Imports Newtonsoft.Json
Imports System.IO.Abstractions
Imports EvtaTra.Utilities
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace DMPresLinkPPT.TemplateManagers
Public Class DeltaMetadata
    <JsonProperty("driveId")> Public ReadOnly Property DriveId As String
    <JsonProperty("folderId")> Public ReadOnly Property FolderId As String
    <JsonProperty("deltaToken")> Public ReadOnly Property DeltaToken As String
    <JsonProperty("folderFullUrl")> Public ReadOnly Property FolderFullUrl As String

    ''' <summary>
    ''' Lacking a parameterless constructor, Json.NET deserializes through this one, matching
    ''' parameter names to JSON keys.
    ''' </summary>
    Public Sub New(folderFullUrl As String, driveId As String, folderId As String, deltaToken As String)
        _FolderFullUrl = folderFullUrl
        _DriveId = driveId
        _FolderId = folderId
        _DeltaToken = deltaToken
    End Sub
End Class
End Namespace
