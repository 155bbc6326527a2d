' Reads and writes the PitchFlair user preferences as string values in the current user's
' ReSlideAI product registry area, through mDOM.oDMVBLib.iProduct. Every property goes through the
' two private helpers, which catch exceptions and either fall back to a default or log, so
' registry errors never reach callers.
Imports DMPresLinkPPT.PitchFlair.Interfaces
Imports EvtaTra.Utilities
Imports DMUtilities

Namespace DMPresLinkPPT.PitchFlair.Services
    <Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage()>
    Public Class PitchFlairSettings
        Implements IPitchFlairSettings

        Private Const AlwaysOnTopSettingName As String = "AlwaysOnTop"
        ''' <summary>
        ''' ShouldRestrictContentSize is stored under this differently named value, so changing the
        ''' constant changes which registry value is read and written.
        ''' </summary>
        Private Const RestrictContentSizeSettingName As String = "UseSimilarCharacterLength"
        Private Const ShowDisclaimerOnOpenSettingName As String = "ShowDisclaimerOnOpen"

        ''' <summary>
        ''' All three settings default to True when their stored value is empty or cannot be read.
        ''' </summary>
        Public ReadOnly Property AlwaysOnTop As Boolean Implements IPitchFlairSettings.AlwaysOnTop
            Get
                Return GetBoolAtlasSetting(AlwaysOnTopSettingName, True)
            End Get
        End Property

        Public Sub SetAlwaysOnTop(value As Boolean) Implements IPitchFlairSettings.SetAlwaysOnTop
            Me.SetBoolAtlasSetting(AlwaysOnTopSettingName, value)
        End Sub

        Public ReadOnly Property ShowDisclaimerOnOpen As Boolean Implements IPitchFlairSettings.ShowDisclaimerOnOpen
            Get
                Return GetBoolAtlasSetting(ShowDisclaimerOnOpenSettingName, True)
            End Get
        End Property

        Public Property ShouldRestrictContentSize As Boolean Implements IPitchFlairSettings.ShouldRestrictContentSize
            Get
                Return GetBoolAtlasSetting(RestrictContentSizeSettingName, True)
            End Get
            Set(value As Boolean)
                SetBoolAtlasSetting(RestrictContentSizeSettingName, value)
            End Set
        End Property

        ''' <summary>
        ''' Only ever turns the flag off; no member of this class writes True to it.
        ''' </summary>
        Public Sub DisableDisclaimerOnOpen() Implements IPitchFlairSettings.DisableDisclaimerOnOpen
            Me.SetBoolAtlasSetting(ShowDisclaimerOnOpenSettingName, False)
        End Sub

        Private Function GetBoolAtlasSetting(ByVal settingName As String, ByVal defaultValue As Boolean) As Boolean
            Try
                Dim value As String = mDOM.oDMVBLib.iProduct.DMProductGetRegKeyValueStr(settingName, False, mDOM.oDMVBLib.iConst.dmProductCodeNamesReSlideAI, Win.HKEY_CURRENT_USER)
                ' An empty string is treated as unset. Any other text goes through ConvertToBool,
                ' and if that throws, the catch below returns the default.
                If value = "" Then
                    Return defaultValue
                End If
                Return mDOM.oDMVBLib.iString.ConvertToBool(value)
            Catch ex As Exception
                Logger.LogError($"Error retreiving the bool setting '{settingName}', returning default ({defaultValue.ToString()})", ex)
                Return defaultValue
            End Try
        End Function

        Private Sub SetBoolAtlasSetting(ByVal settingName As String, ByVal value As Boolean)
            Try
                ' CStr stores the Boolean as the text "True" or "False". A failed write is only
                ' logged.
                mDOM.oDMVBLib.iProduct.DMProductSetRegKeyValue(settingName, CStr(value), False, mDOM.oDMVBLib.iConst.dmProductCodeNamesReSlideAI, Win.HKEY_CURRENT_USER)
            Catch ex As Exception
                Logger.LogError($"Error setting the bool setting '{settingName}' to '{value.ToString()}'", ex)
            End Try
        End Sub
    End Class
End Namespace
