' Builds the shared template-update prompt settings and prompt service once, at type
' initialization. The public shared fields read both Lazy values as soon as the class is first
' touched, not on later use.
Imports DMPresLinkPPT.TemplateManagers.TemplatePromptSetting
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports DMUtilities
Namespace DMPresLinkPPT
    Public Class TemplateUpdatesPromptFactory
        ''' <summary>
        ''' False makes this Lazy not thread safe. The settings come from their parameterless
        ''' constructor.
        ''' </summary>
        Private Shared _promptSettingsInstance As New Lazy(Of TemplateManagers.TemplatePromptSetting.TemplatingPromptSettings)(False)
        Private Shared _templateUpdatesPromptServiceLazyInstance As New Lazy(Of ITemplateUpdatesPromptService)(AddressOf CreateTemplateUpdatesPromptService)

        ''' <summary>
        ''' Shared fields initialize top to bottom. CreateTemplateUpdatesPromptService reads this
        ''' field, so it must stay above the service field, or the service would receive Nothing.
        ''' </summary>
        Public Shared PromptSettingsInstance As TemplateManagers.TemplatePromptSetting.TemplatingPromptSettings = _promptSettingsInstance.Value
        Public Shared TemplateUpdatesPromptServiceInstance As ITemplateUpdatesPromptService = _templateUpdatesPromptServiceLazyInstance.Value

        Private Shared Function CreateTemplateUpdatesPromptService() As TemplateUpdatesPromptService

            Dim _dialogWrapper = New CustomWinformDialogWrapper
            ' The token manager comes from the SharePoint Online factory, and the same settings
            ' instance goes to both the update service and the prompt service.
            Dim _templateUpdateService = New TemplateUpdateService(SharePointOnlineFactories.CreateOrGetTokenManager, PromptSettingsInstance)

            Return New TemplateUpdatesPromptService(PromptSettingsInstance, _dialogWrapper, _templateUpdateService)
        End Function
    End Class
End Namespace
