Imports DMPresLinkPPT.TemplateManagers

Namespace DMPresLinkPPT
Partial Module mPPTDLL

    ''' <summary>
    ''' Loads the template that is now active (after the user switched it): its server updates
    ''' first (rFirmSyncCancelled tells whether the user cancelled them), then its settings, then
    ''' the new file template when the settings ask for it.
    ''' </summary>
    Public Sub LoadActiveTemplate(ByRef rPersonalSyncCancelled As Boolean, ByRef rFirmSyncCancelled As Boolean, ByRef rNewFileSyncCancelled As Boolean)
        RunCheckForTemplateUpdates(TemplateManager.UpdateTemplatesActionId.LoadActiveTemplate, False, rFirmSyncCancelled)
        Template = New cTemplate With {.Name = mPL.ActiveTemplateName()}
        Template.LoadSettingsXML()
        If DMVBLibB.SettingTools.SyncNewPPTFile Then SyncNewFileTemplate()
    End Sub
End Module
End Namespace
