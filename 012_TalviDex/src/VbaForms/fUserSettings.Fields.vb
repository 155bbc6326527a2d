Namespace VbaForms

    ''' <summary>
    ''' The user settings window's fields: filled from the settings, read back into them, and the
    ''' table style cycle page's choice between custom table cycles and every-other row/column cycles.
    ''' </summary>
    Partial Public Class fUserSettings

        ''' <summary>
        ''' Until the window is initialized, it edits the program's settings (mDOM.UserSettings).
        ''' </summary>
        Private Sub InitializeFields()
            If Not bInitialized OrElse gUserSettings Is Nothing Then gUserSettings = UserSettings
            If gUserSettings Is Nothing Then Return
            QAtxtQuickMultiplyBy.Text = CStr(gUserSettings.QuickMultiplyDefaultValue)
            QAtxtQuickDivideBy.Text = CStr(gUserSettings.QuickDivideDefaultValue)
            If gUserSettings.ModelingToolsUserSettings IsNot Nothing Then
                QAcmbHistorical.Text = CStr(gUserSettings.ModelingToolsUserSettings.Historical)
                QAcmbProjected.Text = CStr(gUserSettings.ModelingToolsUserSettings.Projected)
                QAchkboxSumBar.IsChecked = gUserSettings.ModelingToolsUserSettings.SumBar
                QAchkboxGroupRows.IsChecked = gUserSettings.ModelingToolsUserSettings.GroupRows
            End If
            QArbtnCustomTableSC.IsChecked = True
            bInitialized = True
        End Sub

        ''' <summary>
        ''' Reads the fields back into the settings being edited; with vApply they become the
        ''' program's settings. False when a field holds no number.
        ''' </summary>
        Private Function UpdateUserSettings(vApply As Boolean) As Boolean
            If Not IsNumeric(QAtxtQuickMultiplyBy.Text) OrElse Not IsNumeric(QAtxtQuickDivideBy.Text) Then Return False
            gUserSettings.QuickMultiplyDefaultValue = CInt(QAtxtQuickMultiplyBy.Text)
            gUserSettings.QuickDivideDefaultValue = CInt(QAtxtQuickDivideBy.Text)
            If gUserSettings.ModelingToolsUserSettings IsNot Nothing AndAlso IsNumeric(QAcmbHistorical.Text) AndAlso IsNumeric(QAcmbProjected.Text) Then
                gUserSettings.ModelingToolsUserSettings.CopyFrom(New GaldaTro.AtlasSettings.ModelingToolsUserSettingsModel(
                    CInt(QAcmbHistorical.Text), CInt(QAcmbProjected.Text), QAchkboxSumBar.IsChecked = True,
                    QAchkboxGroupRows.IsChecked = True, gUserSettings.ModelingToolsUserSettings.AutoExpandCols))
            End If
            If vApply Then UserSettings = gUserSettings
            Return True
        End Function

        Private Sub QArbtnCustomTableSC_Checked()
            ShowTableStyleToggles({gUserSettings?.MyTableStyleToggle1, gUserSettings?.MyTableStyleToggle2, gUserSettings?.MyTableStyleToggle3,
                                   gUserSettings?.MyTableStyleToggle4, gUserSettings?.MyTableStyleToggle5})
        End Sub

        Private Sub QArbtnEveryOtherSC_Checked()
            ShowTableStyleToggles({gUserSettings?.RowStyleToggle1, gUserSettings?.ColumnStyleToggle1})
        End Sub

        Private Sub ShowTableStyleToggles(vToggles As StyleToggleBase())
            QAcmbTableStyleToggleName.Items.Clear()
            For Each vToggle In vToggles
                If vToggle IsNot Nothing Then QAcmbTableStyleToggleName.Items.Add(vToggle.Name)
            Next
            If QAcmbTableStyleToggleName.Items.Count > 0 Then QAcmbTableStyleToggleName.SelectedIndex = 0
        End Sub

    End Class
End Namespace
