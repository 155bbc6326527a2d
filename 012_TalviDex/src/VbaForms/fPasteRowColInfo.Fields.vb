Imports EvtaTra.UIControls.VBCompatibleControls

Namespace VbaForms
Partial Public Class fPasteRowColInfo

    ''' <summary>
    ''' The boxes, by the paste setting (cUserSettings field) each shows.
    ''' </summary>
    Private Function SettingBoxes() As Dictionary(Of String, CompatibleCheckBox)
        ' Each key is the setting name passed to SettingValue and SetSettingValue; one dictionary
        ' drives both loading and saving, which keeps them in step.
        Return New Dictionary(Of String, CompatibleCheckBox) From {
            {"bPasteRowInfo", QAchkboxPasteRowInfo}, {"bPasteColInfo", QAchkboxPasteColInfo}, {"bPasteRowColSize", QAchkboxPasteSize},
            {"bPasteRowColHiddenState", QAchkboxPasteHiddenState}, {"bPasteRowColGroupedState", QAchkboxPasteGroupedState}, {"bPasteRowColInfoShow", QAchkboxShow}}
    End Function

    Private Sub InitializeFields()
        For Each lBox In SettingBoxes()
            ' The boxes show the settings as they stand when the form opens.
            lBox.Value.Value = CBool(SettingValue(UserSettings, lBox.Key))
        Next
    End Sub

    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        For Each lBox In SettingBoxes()
            ' Every box is written back, changed or not; Cancel writes nothing, so the settings
            ' keep their values.
            SetSettingValue(UserSettings, lBox.Key, lBox.Value.Value)
        Next
        DialogResult = True
    End Sub

    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        DialogResult = False
    End Sub

End Class
End Namespace
