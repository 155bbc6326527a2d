' In-memory flag for whether the templates update prompt is on; it starts False, is switched only
' by the Enable and Disable methods, and is not persisted, so each new instance starts off.
Namespace DMPresLinkPPT.TemplateManagers.TemplatePromptSetting
Public Class TemplatingPromptSettings
    Implements ITemplatingPromptSettings

    Private _isTemplatesUpdatePromptEnabled As Boolean = False

    Public Function IsTemplatesUpdatePromptEnabled() As Boolean Implements ITemplatingPromptSettings.IsTemplatesUpdatePromptEnabled
        Return _isTemplatesUpdatePromptEnabled
    End Function

    Public Sub DisableTemplatesUpdatePrompt() Implements ITemplatingPromptSettings.DisableTemplatesUpdatePrompt
        _isTemplatesUpdatePromptEnabled = False
    End Sub

    Public Sub EnableTemplatesUpdatePrompt() Implements ITemplatingPromptSettings.EnableTemplatesUpdatePrompt
        _isTemplatesUpdatePromptEnabled = True
    End Sub
End Class
End Namespace
