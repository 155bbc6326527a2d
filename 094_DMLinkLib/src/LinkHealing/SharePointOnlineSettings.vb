Imports BelreVo.Interop.AtlasSettings
Imports BelreVo.Office.Productivity.Core.Interfaces
Imports BelreVo.Office.Productivity.Core.Interfaces.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Services

Namespace LinkHealing
''' <summary>
''' Reads and writes the PresLink SharePoint settings through ISettingsClient. All keys live under
''' "RalroMex/PresLink".
''' </summary>
Public Class SharePointOnlineSettings
    Implements ISharePointOnlineSettings

    Private ReadOnly _settingsClient As ISettingsClient
    Private ReadOnly _dateTimeProvider As IDateTimeProvider

    ''' <summary>
    ''' Lazy is thread-safe by default, so only one shared instance is ever built, on first access
    ''' to Instance.
    ''' </summary>
    Private Shared ReadOnly LazyInstance As New Lazy(Of SharePointOnlineSettings)(
            Function() New SharePointOnlineSettings(DMVBLibB.DefaultSettingsConnector.Instance, New DateTimeProvider()))

    Public Shared ReadOnly Property Instance As SharePointOnlineSettings
        Get
            Return LazyInstance.Value
        End Get
    End Property

    Public Sub New(settingsClient As ISettingsClient, dateTimeProvider As IDateTimeProvider)
        _settingsClient = settingsClient
        _dateTimeProvider = dateTimeProvider
    End Sub

    Public Function IsFailedSharePointAuthenticationLinkHealingPromptEnabled() As Boolean _
        Implements ISharePointOnlineSettings.IsFailedSharePointAuthenticationLinkHealingPromptEnabled

        ' The user may have previously selected they do not want to see the prompt indicating a failure to authenticate
        ' when the handler finds link information but we cannot determine which version of SharePoint is used.

        ' Check in the settings whether prompt is disabled
        Dim promptNotShownUntil = GetDisableFailedSharePointAuthenticationLinkHealingPromptUntil()

        If Not promptNotShownUntil.HasValue Then
            Return True
        End If

        ' Return true (enabled) if the current date/time is now later than the setting (we can show the prompt)
        Dim nowUtc = _dateTimeProvider.Now
        ' The test is strict, so at exactly the stored instant the prompt is still disabled.
        Return promptNotShownUntil.Value < nowUtc
    End Function

    Private Function GetDisableFailedSharePointAuthenticationLinkHealingPromptUntil() As DateTime?

        Dim value As DateTime
        ' A missing or unparsable value counts as no restriction, which leaves the prompt enabled.
        If DateTime.TryParse(_settingsClient.GetValue("RalroMex/PresLink", Keys.DisableFailedSharePointAuthenticationLinkHealingPromptUntil),
                             value) Then
            Return value
        End If

        Return Nothing
    End Function

    Public Sub SetDisableFailedSharePointAuthenticationPromptUntil(value As DateTime) _
        Implements ISharePointOnlineSettings.SetDisableFailedSharePointAuthenticationPromptUntil

        ' The round-trip "o" format keeps the full precision and any offset, so TryParse can read
        ' the value back.
        _settingsClient.SetValue("RalroMex/PresLink", Keys.DisableFailedSharePointAuthenticationLinkHealingPromptUntil, value.ToString("o"))
    End Sub

    Public Function IsBelreVoSharePointOnlineEnabled() As Boolean _
        Implements ISharePointOnlineSettings.IsBelreVoSharePointOnlineEnabled

        Dim value = _settingsClient.GetValue("RalroMex/PresLink", Keys.SharePointOnlinePresLinkingEnabled)

        ' Any non-empty value other than "False", ignoring case, means enabled. "0" or "no"
        ' therefore count as enabled.
        If Not String.IsNullOrEmpty(value) Then
            ' New setting exists; use its value
            Return Not String.Equals(value, "False", StringComparison.OrdinalIgnoreCase)
        End If

        ' No new setting; check if the legacy setting exists
        Dim legacyValue = _settingsClient.GetValue("RalroMex/PresLink", Keys.BelreVoSharePointOnlineEnabled)

        ' A missing legacy value is Nothing, which is not equal to "False", so it defaults to
        ' enabled.
        Dim isEnabled = Not String.Equals(legacyValue, "False", StringComparison.OrdinalIgnoreCase)

        ' Upgrade the legacy setting
        SetBelreVoSharePointOnlineEnabled(isEnabled)

        Return isEnabled
    End Function

    Public Sub SetBelreVoSharePointOnlineEnabled(value As Boolean) _
        Implements ISharePointOnlineSettings.SetBelreVoSharePointOnlineEnabled

        ' Writes exactly "True" or "False", matching the case-insensitive "False" check on read.
        Dim strValue = If(value, "True", "False")
        _settingsClient.SetValue("RalroMex/PresLink", Keys.SharePointOnlinePresLinkingEnabled, strValue)
    End Sub

    ''' <summary>
    ''' These strings are the stored setting names. Renaming one makes existing stored values
    ''' unreachable.
    ''' </summary>
    Public Class Keys
        Friend Const DisableFailedSharePointAuthenticationLinkHealingPromptUntil = "DisableFailedSharePointAuthenticationLinkHealingPromptUntil"
        Friend Const BelreVoSharePointOnlineEnabled = "BelreVoSharePointOnlineEnabled"
        Friend Const SharePointOnlinePresLinkingEnabled = "SharePointOnlinePresLinkingEnabled"
    End Class
End Class
End Namespace
