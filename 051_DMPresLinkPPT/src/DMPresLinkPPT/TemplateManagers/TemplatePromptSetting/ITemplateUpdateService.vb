' Runs template updates and reports whether an update is needed, whether one is allowed in a
' startup-aware way, and whether the last attempt succeeded.
Namespace DMPresLinkPPT.TemplateManagers.TemplatePromptSetting
Public Interface ITemplateUpdateService

    Sub UpdateTemplates()

    ReadOnly Property LastUpdateAttemptSuccessful As Boolean

    Function IsTemplateUpdateNeeded() As Boolean

    Function CanUpdate(isCalledOnStartup As Boolean) As Boolean

End Interface
End Namespace
