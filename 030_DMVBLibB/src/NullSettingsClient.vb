' Implements IAtlasSettingsClient as a client that does nothing. The restore and SetValue methods
' ignore their arguments, and GetDefaults, GetSettings and GetValue return Nothing, so anything
' using it must cope with Nothing instead of a list or a value.
Imports BelreVo.Utilities.Atlas.Settings

Public Class NullSettingsClient
    Implements IAtlasSettingsClient

    Public Sub RestoreDefaults(path As String) Implements IAtlasSettingsClient.RestoreDefaults

    End Sub

    Public Sub RestoreSingleDefault(path As String, name As String) Implements IAtlasSettingsClient.RestoreSingleDefault

    End Sub

    Public Sub SetValue(path As String, name As String, value As String) Implements IAtlasSettingsClient.SetValue

    End Sub

    Public Function GetDefaults() As SettingList Implements IAtlasSettingsClient.GetDefaults
        Return Nothing
    End Function

    Public Function GetSettings(path As String) As SettingList Implements IAtlasSettingsClient.GetSettings
        Return Nothing
    End Function

    Public Function GetValue(path As String, name As String) As String Implements IAtlasSettingsClient.GetValue
        Return Nothing
    End Function
End Class
