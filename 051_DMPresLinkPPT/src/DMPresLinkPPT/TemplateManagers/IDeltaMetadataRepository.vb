Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace DMPresLinkPPT.TemplateManagers
''' <summary>
''' Stores DeltaMetadata from a TemplateDirDelta and optionally earlier metadata, reads it back
''' through RetrieveDeltaMetadata, and clears it through ClearDeltaMetadata.
''' </summary>
Public Interface IDeltaMetadataRepository
    Function RetrieveDeltaMetadata() As DeltaMetadata
    ''' <summary>
    ''' Omitting previousDeltaMetadata passes Nothing.
    ''' </summary>
    Sub StoreDeltaMetadata(templateDirDelta As TemplateDirDelta, Optional previousDeltaMetadata As DeltaMetadata = Nothing)
    Sub ClearDeltaMetadata()
End Interface
End Namespace
