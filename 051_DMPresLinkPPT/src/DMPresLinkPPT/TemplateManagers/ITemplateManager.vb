' Template lifecycle operations: updating, publishing and backing up templates, handling metadata,
' maintaining theme files and logging usage. Its four theme-file members have the same signatures
' as those in IThemeFilesService.
Namespace DMPresLinkPPT.TemplateManagers
Public Interface ITemplateManager
    ''' <summary>
    ''' rWasCancelled is ByRef so that the implementation can report a cancellation back to the
    ''' caller; its default applies only when the caller omits the argument.
    ''' </summary>
    Sub UpdateTemplates(localActionId As TemplateManager.UpdateTemplatesActionId, Optional copyImages As Boolean = False, Optional isCalledOnStartup As Boolean = False, Optional ByRef rWasCancelled As Boolean = False)
    Sub PublishTemplates()
    Sub BackupServerTemplate(serverTemplateFolderPath As String)
    Sub UpdateMetadata()
    Sub PublishMetadata(serverMetadataFolderPath As String)
    Sub CleanUpThemeFiles()
    Sub PickOffStrayThemeFiles()
    Sub WriteThemeFilesList(templatePath As String)
    Function ReadThemeFilesXml() As String()
    Sub LogActionIdAsUsage(localActionId As String, serverTemplateFolderPath As String)
End Interface
End Namespace
