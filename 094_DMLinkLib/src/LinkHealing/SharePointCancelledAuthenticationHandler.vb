' Decides what happens after the user backs out of SharePoint sign-in during link healing. It
' shows a prompt, stops if the user picks Cancel, and otherwise lets healing continue without
' SharePoint. If the user asks not to be prompted again, it saves a resume time in the settings.
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Interfaces

Namespace LinkHealing
Public Class SharePointCancelledAuthenticationHandler
    Implements ISharePointCancelledAuthenticationHandler

    Private ReadOnly _sharePointSignInPrompt As IFailedSharePointAuthenticationLinkHealingPrompt
    Private ReadOnly _sharePointOnlineSettings As SharePointOnline.ISharePointOnlineSettings
    Private ReadOnly _dateTimeProvider As IDateTimeProvider

    Public Sub New(sharePointSignInPrompt As IFailedSharePointAuthenticationLinkHealingPrompt,
                   sharePointOnlineSettings As SharePointOnline.ISharePointOnlineSettings,
                   dateTimeProvider As IDateTimeProvider)
        _sharePointSignInPrompt = sharePointSignInPrompt
        _sharePointOnlineSettings = sharePointOnlineSettings
        _dateTimeProvider = dateTimeProvider
    End Sub

    Public Function HandleCancelledAuthentication() As SharePointAuthenticationCancelledLinkHealingResultType _
        Implements ISharePointCancelledAuthenticationHandler.HandleCancelledAuthentication

        Dim promptResult = _sharePointSignInPrompt.Show()

        ' Every result type other than Cancel falls through and ends in
        ' ContinueWithoutSharePointLinkHealing.
        If promptResult.ResultType = SharePointAuthenticationCancelledLinkHealingResultType.Cancel Then
            ' User selected cancel from the dialog, do not continue
            Return SharePointAuthenticationCancelledLinkHealingResultType.Cancel
        End If

        If promptResult.DoNotShowPromptAgain Then
            ' Store in the settings when the prompt should be disabled until
            Dim nowUtc = _dateTimeProvider.Now
            ' The duration must have a value whenever DoNotShowPromptAgain is set, since .Value
            ' throws InvalidOperationException otherwise. For example, Now at 10:00 plus two hours
            ' stores 12:00, and SharePointOnlineSettings enables the prompt again once the stored
            ' time is earlier than Now.
            Dim showPromptAgainAt = nowUtc.Add(promptResult.DoNotShowPromptAgainDuration.Value)
            _sharePointOnlineSettings.SetDisableFailedSharePointAuthenticationPromptUntil(showPromptAgainAt)
        End If

        Return SharePointAuthenticationCancelledLinkHealingResultType.ContinueWithoutSharePointLinkHealing
    End Function
End Class
End Namespace
