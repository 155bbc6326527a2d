' Theme file upkeep: cleaning up theme files, picking off stray ones, and writing or reading the
' theme file list.
Namespace DMPresLinkPPT.TemplateManagers
Public Interface IThemeFilesService
    Sub CleanUpThemeFiles()
    Sub PickOffStrayThemeFiles()
    Sub WriteThemeFilesList(templatePath As String)
    Function ReadThemeFilesXml() As String()
End Interface
End Namespace
