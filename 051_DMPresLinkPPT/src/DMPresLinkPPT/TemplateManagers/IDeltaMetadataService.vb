' Loads delta metadata from the given path and validates it before returning it.
Imports DMPresLinkPPT.TemplateManagers.TemplateManager

Namespace DMPresLinkPPT.TemplateManagers
Public Interface IDeltaMetadataService
    Function RetrieveAndValidateDeltaMetadata(metadataPath As String) As DeltaMetadata
End Interface
End Namespace
