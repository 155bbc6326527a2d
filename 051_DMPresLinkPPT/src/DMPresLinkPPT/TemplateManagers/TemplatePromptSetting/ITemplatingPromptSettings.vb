' Reads the enabled state of the templates update prompt and turns it on or off.
Namespace DMPresLinkPPT.TemplateManagers.TemplatePromptSetting
Public Interface ITemplatingPromptSettings
    Function IsTemplatesUpdatePromptEnabled() As Boolean
    Sub DisableTemplatesUpdatePrompt()
    Sub EnableTemplatesUpdatePrompt()
End Interface
End Namespace
