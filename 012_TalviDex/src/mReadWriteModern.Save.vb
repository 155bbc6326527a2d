Partial Module mReadWriteModern

    ''' <summary>
    ''' Writes the settings to the settings store where LoadUserSettingsFromDatabase reads them: the
    ''' styles, the table and row/column styles, each tool's settings and the toggles under their
    ''' fields' names (a style toggle's name also becomes its hot key action's).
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
        For Each lField In GetType(cUserSettings).GetFields()
            Dim lToggle As Object = lField.GetValue(vUserSettings)
            If TypeOf lToggle Is cStyleToggle Then
                SaveToggleToDatabaseAndUpdateAction(lField.Name, lToggle.Name, lToggle)
            ElseIf TypeOf lToggle Is StyleToggleBase OrElse TypeOf lToggle Is cLongToggle Then
                SaveToggleToDatabase(lField.Name, lToggle)
            End If
        Next
    End Sub

End Module
