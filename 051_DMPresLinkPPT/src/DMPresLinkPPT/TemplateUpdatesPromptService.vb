' Offers the user a template update, but only when the update service reports that one is needed
' and the prompt setting is still on. A Yes runs the update. A No, a finished update or a
' cancelled SharePoint Online sign-in turns the prompt setting off, so the question is not asked
' again. When retries are allowed and the last attempt failed, retry wording is shown instead, and
' other update failures call the same method again.
Imports DMPresLinkPPT.TemplateManagers.TemplatePromptSetting
Imports DMUtilities
Imports QuavoTec

Namespace DMPresLinkPPT
Public Class TemplateUpdatesPromptService
    Implements ITemplateUpdatesPromptService

    Private ReadOnly _templatingPromptSettings As ITemplatingPromptSettings
    Private ReadOnly _dialog As ICustomWinformDialogWrapper
    Private ReadOnly _templateManager As ITemplateUpdateService

    Public Sub New(templatingPromptSettings As ITemplatingPromptSettings, dialog As ICustomWinformDialogWrapper, templateManager As ITemplateUpdateService)
        _templatingPromptSettings = templatingPromptSettings
        _dialog = dialog
        _templateManager = templateManager
    End Sub

    Public Sub PromptForTemplateUpdates(ByVal retryOnFailure As Boolean) Implements ITemplateUpdatesPromptService.PromptForTemplateUpdates
        If ShouldShowUpdatePrompt() Then
            Dim updatePromptResult As MsgBoxResult

            ' Retry wording needs both conditions: the caller allows retries and the last recorded
            ' attempt failed. Otherwise the plain question is shown.
            If retryOnFailure AndAlso Not _templateManager.LastUpdateAttemptSuccessful Then
                updatePromptResult = ShowUpdateRetryPrompt()
            Else
                updatePromptResult = ShowUpdatePrompt()
            End If

            If updatePromptResult = MsgBoxResult.Yes Then
                Try
                    _templateManager.UpdateTemplates()
                    _templatingPromptSettings.DisableTemplatesUpdatePrompt()
                Catch ex As BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Exceptions.SharePointOnlineAuthenticationCanceledException
                    _templatingPromptSettings.DisableTemplatesUpdatePrompt()
                Catch ex As Exception
                    If retryOnFailure Then
                        ' Calling the method again re-checks whether the prompt should appear. The
                        ' cycle ends when the user answers No, which disables the prompt, or when
                        ' an update completes.
                        PromptForTemplateUpdates(True)
                    End If
                End Try
            Else
                _templatingPromptSettings.DisableTemplatesUpdatePrompt()
            End If
        End If
    End Sub

    Private Function ShouldShowUpdatePrompt() As Boolean
        Return _templateManager.IsTemplateUpdateNeeded() AndAlso _templatingPromptSettings.IsTemplatesUpdatePromptEnabled()
    End Function

    Private Function ShowUpdatePrompt() As MsgBoxResult
        Return _dialog.ShowDialog("There may be updates to your firm's formats and branding customizations.  Do you want to check for the latest updates now?",
                                  New CustomWinformDialogOptions() With {
                                      .BoxStyle = MsgBoxStyle.YesNo
                                  })
    End Function

    Private Function ShowUpdateRetryPrompt() As MsgBoxResult
        Return _dialog.ShowDialog("Template files failed to download. Reach out to your internal IT to ensure access to your SharePoint tenant. If the issue persists please contact BelreVo support. Would you like to retry syncing the templates?",
                                  New CustomWinformDialogOptions() With {
                                      .BoxStyle = MsgBoxStyle.YesNo
                                  })
    End Function

End Class
End Namespace
