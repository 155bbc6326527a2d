' Exposes a few shared settings under the RalroMex/PresLink path of DefaultSettingsConnector:
' three Boolean sync flags, a flexible-linking check and the access level. Every getter catches
' any failure, logs it wrapped in a SettingAccessException and returns a fallback, either False or
' the User level. Setters log and swallow failures the same way. The access level is stored not as
' its number but as one of three fixed tokens, which the nested AccessLevelValues class translates
' in both directions.
Imports EvtaTra.Utilities

Public Class SettingTools
    Public Const SyncNewBookFileLabel = "SyncFileNewBook"
    Public Const SyncNewSheetFileLabel = "SyncFileNewSheet"
    Public Const SyncNewPPTFileLabel = "SyncFileNewPPT"
    Public Const AccessLevelLabel As String = "QZ"
    ''' <summary>
    ''' The two lookups invert each other only for DM and Admin. Every other number is written as
    ''' the user token, and any unrecognised or Nothing stored string reads back as User. Example:
    ''' GetEncryptedValue(99) returns EncryptedUserValue, which GetDecryptedValue turns into
    ''' xAccessLevel.User, not 99.
    ''' </summary>
    Private Class AccessLevelValues
        Public Shared EncryptedDMLevelValue As String = "%B01AD5BE0D"
        Public Shared EncryptedAdminValue As String = "%B383DCEFB7"
        Public Shared EncryptedUserValue As String = "%B2F4DBDF21"

        Public Shared Function GetDecryptedValue(ByVal encryptedValue As String) As Integer
            Select Case encryptedValue
                Case EncryptedDMLevelValue
                    Return mdlDMEnum.xAccessLevel.DM
                Case EncryptedAdminValue
                    Return mdlDMEnum.xAccessLevel.Admin
                Case Else
                    Return mdlDMEnum.xAccessLevel.User
            End Select
        End Function

        Public Shared Function GetEncryptedValue(ByVal value As Integer) As String
            Select Case value
                Case mdlDMEnum.xAccessLevel.Admin
                    Return EncryptedAdminValue
                Case mdlDMEnum.xAccessLevel.DM
                    Return EncryptedDMLevelValue
                Case Else
                    Return EncryptedUserValue
            End Select
        End Function
    End Class
    Private Shared Function OnlineSettings() As DefaultSettingsConnector
        Return DefaultSettingsConnector.Instance
    End Function

    ''' <summary>
    ''' True when FlexibleLinkingPath holds any non-blank text; Nothing, empty or whitespace gives
    ''' False.
    ''' </summary>
    Public Shared ReadOnly Property IsFlexibleLinkingEnabled As Boolean
        Get
            Try
                Return Not String.IsNullOrWhiteSpace(OnlineSettings.GetValue("RalroMex/PresLink", "FlexibleLinkingPath"))
            Catch ex As Exception
                Logger.LogError(New SettingAccessException("FlexibleLinkingPath", ex))
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Boolean.Parse accepts only True or False text, ignoring case and surrounding spaces, so
    ''' Nothing or any other stored value is logged and read as False. SyncNewSheetFile and
    ''' SyncNewPPTFile below follow the same pattern with their own keys.
    ''' </summary>
    Public Shared Property SyncNewBookFile As Boolean
        Get
            Try
                Dim value = OnlineSettings.GetValue("RalroMex/PresLink", SyncNewBookFileLabel)
                Return Boolean.Parse(value)
            Catch ex As Exception
                Logger.LogError(New SettingAccessException(SyncNewBookFileLabel, ex))
                Return False
            End Try
        End Get
        Set
            ' A failed write is only logged, so the caller cannot tell that the value was not
            ' saved.
            Try
                OnlineSettings.SetValue("RalroMex/PresLink", SyncNewBookFileLabel, value)
            Catch ex As Exception
                Logger.LogError(New SettingAccessException(SyncNewBookFileLabel, ex))
            End Try
        End Set
    End Property
    Public Shared Property SyncNewSheetFile As Boolean
        Get
            Try
                Dim value = OnlineSettings.GetValue("RalroMex/PresLink", SyncNewSheetFileLabel)
                Return Boolean.Parse(value)
            Catch ex As Exception
                Logger.LogError(New SettingAccessException(SyncNewSheetFileLabel, ex))
                Return False
            End Try
        End Get
        Set
            Try
                OnlineSettings.SetValue("RalroMex/PresLink", SyncNewSheetFileLabel, value)
            Catch ex As Exception
                Logger.LogError(New SettingAccessException(SyncNewSheetFileLabel, ex))
            End Try
        End Set
    End Property
    Public Shared Property SyncNewPPTFile As Boolean
        Get
            Try
                Dim value = OnlineSettings.GetValue("RalroMex/PresLink", SyncNewPPTFileLabel)
                Return Boolean.Parse(value)
            Catch ex As Exception
                Logger.LogError(New SettingAccessException(SyncNewPPTFileLabel, ex))
                Return False
            End Try
        End Get
        Set
            Try
                OnlineSettings.SetValue("RalroMex/PresLink", SyncNewPPTFileLabel, value)
            Catch ex As Exception
                Logger.LogError(New SettingAccessException(SyncNewPPTFileLabel, ex))
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Reading falls back to User in two cases: when the lookup throws, and, through
    ''' AccessLevelValues, when the stored token is unknown.
    ''' </summary>
    Public Shared Property AccessLevel As Integer
        Get
            Try
                Return AccessLevelValues.GetDecryptedValue(OnlineSettings.GetValue("RalroMex/PresLink", AccessLevelLabel))
            Catch ex As Exception
                Logger.LogError(New SettingAccessException(AccessLevelLabel, ex))
                Return mdlDMEnum.xAccessLevel.User
            End Try
        End Get
        Set(ByVal value As Integer)
            Try
                Dim encryptedValue As String = AccessLevelValues.GetEncryptedValue(value)
                OnlineSettings.SetValue("RalroMex/PresLink", AccessLevelLabel, encryptedValue)
            Catch ex As Exception
                Logger.LogError(New SettingAccessException(AccessLevelLabel, ex))
            End Try
        End Set
    End Property
End Class
