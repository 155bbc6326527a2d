' Adapts the base save manager to user settings. The constructor supplies the default file name,
' folder, filter and title, SaveSettingsToFile delegates to SaveUserSettings, and the confirmation
' places the saved path between two loaded strings.
Imports DMVBLibB.iScreen

Public Class UserSettingsSaveManager
    Inherits DMVBLibB.UserSettingsHotkeySaveManager

    Private _userSettings As cUserSettings
    Friend Sub New(vUserSettings As cUserSettings)
        ' The filter uses the Windows dialog format: a description and a pattern separated by a
        ' null character.
        MyBase.New(New DMUtilities.SaveDialogInfo("MyUserPreferences.xml", oDMVBLib.iFileLocations.SettingsPath, "XML Files (*.xml)" + vbNullChar + "*.xml", "xml", "User Preferences File Export"))
        _userSettings = vUserSettings
    End Sub
    Public Overrides Function SaveSettingsToFile(vFilename As String) As Boolean
        Return SaveUserSettings(_userSettings, vFilename)
    End Function

    Public Overrides Sub ShowExportConfirmationMessage(vFileFullName As String)
        DMMsgBox("", oDMVBLib.iString(False).DMLoadString(3132, 1) & vFileFullName & oDMVBLib.iString(False).DMLoadString(4, 1), MsgBoxStyle.Information, "BelreVo", Nothing, 0)
    End Sub

End Class
