Partial Module mReadWriteModern

    ''' <summary>
    ''' Writes the settings to the settings store where LoadUserSettingsFromDatabase reads them: the
    ''' styles, the table and row/column styles, each tool's settings, the general, AutoColor and undo
    ''' settings and the toggles under their fields' names (a style toggle's name also becomes its
    ''' hot key action's).
    ''' </summary>
    Public Sub SaveUserSettingsToDatabase(vUserSettings As cUserSettings)
        SaveStylesToDatabase(vUserSettings)
        SaveTableStylesToDatabase(vUserSettings)
        SaveRowColumnStylesToDatabase(vUserSettings)
        SaveSmartCopyRightSettings(vUserSettings)
        SaveSmartCopyDownSettings(vUserSettings)
        SaveSmartFillDatesSettings(vUserSettings)
        SaveSmartFillNumbersSettings(vUserSettings)
        SaveSmartFormulaRowSpacingSettings(vUserSettings)
        SaveSmartFormulaColumnSpacingSettings(vUserSettings)
        SavePasteRowColumnInfoSettings(vUserSettings)
        SaveValueSettings(vUserSettings, GeneralSettings, AddressOf SaveSettingToDatabase)
        SaveValueSettings(vUserSettings, AutoColorSettings, AddressOf SaveAutoColorSettingToDatabase)
        SaveValueSettings(vUserSettings, UndoRedoSettings, AddressOf SaveUndoRedoSettingToDatabase)
        For Each lField In GetType(cUserSettings).GetFields()
            Dim lToggle As Object = lField.GetValue(vUserSettings)
            If TypeOf lToggle Is cStyleToggle Then
                SaveToggleToDatabaseAndUpdateAction(lField.Name, lToggle.Name, lToggle)
            ElseIf TypeOf lToggle Is StyleToggleBase OrElse TypeOf lToggle Is cLongToggle Then
                SaveToggleToDatabase(lField.Name, lToggle)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each field's value under its node, as RetrieveValueSettings reads it back (a style by its
    ''' name); a field with no value writes nothing.
    ''' </summary>
    Private Sub SaveValueSettings(vUserSettings As cUserSettings, vSettings As (Node As String, Field As String, DefaultValue As Object)(), vSaveSetting As Action(Of String, String))
        For Each lSetting In vSettings
            Dim lValue As Object = GetType(cUserSettings).GetField(lSetting.Field).GetValue(vUserSettings)
            If TypeOf lValue Is cStyle Then lValue = CType(lValue, cStyle).FriendlyName
            If lValue IsNot Nothing Then vSaveSetting(lSetting.Node, Convert.ToString(lValue, Globalization.CultureInfo.InvariantCulture))
        Next
    End Sub

End Module
