' Exposes TemplateManager's update operations and mDOM's update check through
' ITemplateUpdateService, and gates startup updates on acquiring a token without user interaction.
' When that silent acquisition fails on startup, it switches on the update prompt in the injected
' ITemplatingPromptSettings.
Imports EvtaTra.Utilities
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Extensions
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Services

Namespace DMPresLinkPPT.TemplateManagers.TemplatePromptSetting
Public Class TemplateUpdateService
    Implements ITemplateUpdateService

    Private ReadOnly _tokenManager As IMicrosoftIdentityTokenManager
    Private ReadOnly _templatingPromptSettings As ITemplatingPromptSettings

    Public ReadOnly Property LastUpdateAttemptSuccessful As Boolean Implements ITemplateUpdateService.LastUpdateAttemptSuccessful
        Get
            Return TemplateManager.Instance.LastUpdateAttemptSuccessful
        End Get
    End Property

    Public Sub New(tokenManager As IMicrosoftIdentityTokenManager, templatingPromptSettings As ITemplatingPromptSettings)
        _tokenManager = tokenManager
        _templatingPromptSettings = templatingPromptSettings
    End Sub

    Public Sub UpdateTemplates() Implements ITemplateUpdateService.UpdateTemplates
        TemplateManager.Instance.UpdateTemplates(TemplateManager.UpdateTemplatesActionId.StartAfterViewLoaded, False, False, False)
    End Sub

    Public Function IsTemplateUpdateNeeded() As Boolean Implements ITemplateUpdateService.IsTemplateUpdateNeeded
        Return mDOM.IsTemplateUpdateNeeded()
    End Function

    Public Function CanUpdate(isCalledOnStartup As Boolean) As Boolean Implements ITemplateUpdateService.CanUpdate
        Try
            ' Outside startup no token check is made and the result is True.
            If isCalledOnStartup Then
                ' Task.Run moves the async check to the thread pool and .Result blocks until it
                ' finishes; a fault arrives as an AggregateException, lands in the Catch and
                ' yields False without enabling the prompt.
                Dim canUpdate_ = Task.Run(Function() _tokenManager.CanAcquireTokenSilentlyAsync()).Result
                If Not canUpdate_ Then
                    Logger.LogDebug("Failed to acquire token silently, not attempting update on startup", Nothing, 3)
                    _templatingPromptSettings.EnableTemplatesUpdatePrompt()
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function
End Class
End Namespace
