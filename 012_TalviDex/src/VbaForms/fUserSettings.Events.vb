Imports System.Windows.Controls
Imports EvtaTra.UIControls.VBCompatibleControls

Namespace VbaForms

    ''' <summary>
    ''' The user settings window's buttons and the changes of its fields: OK and Apply make the
    ''' window's settings the program's, Cancel closes without; a change enables Apply, and the boxes
    ''' and option buttons that govern others enable them.
    ''' </summary>
    Partial Public Class fUserSettings

        Private Sub QAbtnOKButton_Click() Handles QAbtnOKButton.Click
            If ApplySettings() Then Close()
        End Sub

        Private Sub QAbtnApplyButton_Click() Handles QAbtnApplyButton.Click
            If ApplySettings() Then QAbtnApplyButton.Enabled = False
        End Sub

        Private Sub QAbtnCancelButton_Click() Handles QAbtnCancelButton.Click
            Close()
        End Sub

        Private Function ApplySettings() As Boolean
            If UpdateUserSettings(True) Then Return True
            DMVBLibB.iScreen.DMMsgBox("", "Please enter a number in each number field.", MsgBoxStyle.Exclamation, "BelreVo", Nothing, 0UI)
            Return False
        End Function

        Private Sub fUserSettings_Closed() Handles Me.Closed
            mDOM.currentUserSettingForm = Nothing
        End Sub

        ''' <summary>
        ''' A preferences file (one that Export wrote) becomes the settings the window edits; Apply
        ''' or OK makes them the program's.
        ''' </summary>
        Private Sub QAbtnImportPreferences_Click() Handles QAbtnImportPreferences.Click
            Dim lDialog As New Microsoft.Win32.OpenFileDialog With {.Filter = "XML Files (*.xml)|*.xml", .InitialDirectory = oDMVBLib.iFileLocations.SettingsPath}
            If lDialog.ShowDialog() <> True Then Return
            Dim lImported As cUserSettings = LoadUserSettings(lDialog.FileName)
            If lImported Is Nothing Then
                DMVBLibB.iScreen.DMMsgBox("", "The file holds no preferences that can be read.", MsgBoxStyle.Exclamation, "BelreVo", Nothing, 0UI)
                Return
            End If
            gUserSettings = lImported
            bHasClickedImport = True
            InitializeFields()
            EnableApply()
        End Sub

        ''' <summary>
        ''' The user's access level (mDOM.AccessLevel), as 030's access level window sets it; the
        ''' administrator's level takes the administrator's password.
        ''' </summary>
        Private Sub QAbtnAccessLevel_Click() Handles QAbtnAccessLevel.Click
            Dim lForm As New DMVBLibB.fAccessLevel(HWnd) With {.AccessLevel = mDOM.AccessLevel, .MsgBoxCaption = "BelreVo",
                .AdminPassword = oDMVBLib.iProduct.DMProductGetRegKeyValueStr(DMVBLibB.mConst.dmRegAdminPassword)}
            lForm.ShowDialog()
            If lForm.DialogResult = True Then mDOM.AccessLevel = lForm.AccessLevel
        End Sub

        ''' <summary>
        ''' A preview is first made when its tab is first shown (SelectionChanged also comes from the
        ''' lists inside the tabs).
        ''' </summary>
        Private Sub QAmpgUserSettings_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles QAmpgUserSettings.SelectionChanged
            If e.OriginalSource IsNot QAmpgUserSettings Then Return
            bStylePreviewsGenerated = bStylePreviewsGenerated OrElse QAmpgUserSettings.SelectedItem Is QAtabStyleCycles
            bTablePreviewsGenerated = bTablePreviewsGenerated OrElse QAmpgUserSettings.SelectedItem Is QAtabTableStyleCycles
            UpdatePreview(QAmpgUserSettings.SelectedItem)
        End Sub

        Private Sub Setting_Changed() Handles QAchkboxAutoColorText.Click, QAchkboxAutoColorDate.Click, QAchkboxAutoColorHyperlinks.Click,
                QAcmbWksStyle.SelectionChanged, QAcmbPaintbrushStyle.SelectionChanged, QAcmbErrorMsg.SelectionChanged,
                QArbtnZoom5.Click, QArbtnZoom10.Click, QArbtnZoom15.Click, QArbtnZoom20.Click, QArbtnZoom25.Click,
                QAchkboxFormulasRight.Click, QAchkboxSkipTextRight.Click, QAchkboxSkipTextDown.Click, QAchkboxFormatRight.Click, QAchkboxFormatDown.Click,
                QAchkboxShowRight.Click, QAchkboxShowDown.Click, QAchkboxStopAtSum.Click, QAcmbOpsRight.SelectionChanged, QAcmbOpsDown.SelectionChanged,
                QAtxtValueRight.TextChanged, QAtxtValueDown.TextChanged,
                QAcmbStartMonthDates.SelectionChanged, QAcmbStartYearDates.SelectionChanged, QAcmbEndMonthDates.SelectionChanged, QAcmbEndYearDates.SelectionChanged,
                QAcmbFormatDates.SelectionChanged, QAcmbSpacingDates.SelectionChanged, QArbtnAcrossDates.Click, QArbtnDownDates.Click, QAchkboxShowDates.Click,
                QAcmbFormulaSpacingCol.SelectionChanged, QAcmbReferenceSpacingCol.SelectionChanged, QAchkboxFmlaColSpacing.Click,
                QAtxtStartValueNumbers.TextChanged, QAtxtEndValueNumbers.TextChanged, QAtxtIntervalNumbers.TextChanged,
                QAcmbFormatNumbers.SelectionChanged, QAcmbSpacingNumbers.SelectionChanged, QAchkboxShowNumbers.Click, QArbtnAcrossNumbers.Click, QArbtnDownNumbers.Click,
                QAcmbFormulaSpacingRow.SelectionChanged, QAcmbReferenceSpacingRow.SelectionChanged, QAchkboxShowFmlaRowSpacing.Click,
                QAtxtUndoCellMax.TextChanged, QAchkboxFontName.Click, QAchkboxFontSize.Click, QAchkboxFontColor.Click, QAchkboxNumber.Click,
                QAchkboxFontStyle.Click, QAchkboxUnderline.Click, QAchkboxStrikethrough.Click, QAchkboxScripts.Click, QAchkboxBorder.Click,
                QAchkboxHorizontalAlignment.Click, QAchkboxVerticalAlignment.Click, QAchkboxPatterns.Click,
                QAchkboxOrientation.Click, QAchkboxIndents.Click, QAchkboxShrinkToFit.Click, QAchkboxWrapText.Click, QAchkboxFormula.Click
            EnableApply()
        End Sub

        Private Sub GoverningSetting_Changed() Handles QAchkboxAutoColor.Changed, QAchkboxFont.Changed, QAchkboxFontEffects.Changed,
                QAchkboxAlignment.Changed, QAchkboxAlignmentEffects.Changed,
                QArbtnContiguousRight.Click, QArbtnIntervalsRight.Click, QArbtnAllRight.Click, QArbtnAllIntervalsRight.Click,
                QArbtnContiguousDown.Click, QArbtnIntervalsDown.Click, QArbtnAllDown.Click, QArbtnAllIntervalsDown.Click,
                QAchkboxValuesRight.Click, QAchkboxAdjustRight.Click, QAchkboxValuesDown.Click, QAchkboxAdjustDown.Click,
                QArbtnDayDates.Click, QArbtnMonthDates.Click, QArbtnYearDates.Click
            EnableControls()
            EnableApply()
        End Sub

        ''' <summary>
        ''' The format list of smart fill numbers holds the styles of the type chosen.
        ''' </summary>
        Private Sub NumbersType_Click() Handles QArbtnNumberNumbers.Click, QArbtnCurrencyNumbers.Click, QArbtnPercentNumbers.Click
            ShowStyles(QAcmbFormatNumbers, CType(ShownValue(SettingControls()("SmartFillNumbersType"), False), mConst.DMStyleCategory))
            EnableApply()
        End Sub

        ''' <summary>
        ''' What the boxes and option buttons govern: a group box its boxes; a smart copy's
        ''' interval where it copies at intervals, its operation and value where it adjusts the
        ''' values; the dates' months unless they go by years.
        ''' </summary>
        Private Sub EnableControls()
            For Each lGroup In CheckBoxGroups()
                For Each lBox In lGroup.Value
                    lBox.Enabled = lGroup.Key.Value
                Next
            Next
            QAtxtIntervalRight.Enabled = QArbtnIntervalsRight.Value OrElse QArbtnAllIntervalsRight.Value
            QAspnValueRight.Enabled = QAtxtIntervalRight.Enabled
            QAtxtIntervalDown.Enabled = QArbtnIntervalsDown.Value OrElse QArbtnAllIntervalsDown.Value
            QAspnValueDown.Enabled = QAtxtIntervalDown.Enabled
            QAcmbOpsRight.Enabled = QAchkboxValuesRight.Value AndAlso QAchkboxAdjustRight.Value
            QAtxtValueRight.Enabled = QAcmbOpsRight.Enabled
            QAcmbOpsDown.Enabled = QAchkboxValuesDown.Value AndAlso QAchkboxAdjustDown.Value
            QAtxtValueDown.Enabled = QAcmbOpsDown.Enabled
            QAcmbStartMonthDates.Enabled = Not QArbtnYearDates.Value
            QAcmbEndMonthDates.Enabled = QAcmbStartMonthDates.Enabled
        End Sub

    End Class
End Namespace
