Imports System.Reflection
Imports System.Windows
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities.ExtensionMethods

Namespace VbaForms

    ''' <summary>
    ''' The user settings window's fields: joined to the view's named controls, filled from a copy of
    ''' the settings and read back into it; with Apply (or OK) the copy becomes the program's
    ''' settings and goes to the settings store.
    ''' </summary>
    Partial Public Class fUserSettings

        ''' <summary>
        ''' The controls that show the settings, by the cUserSettings field each shows: a check box,
        ''' text box or combo box shows the value (a spacing combo box its 1-based place, a style
        ''' combo box the style's name), a colour label the colour; values and radio buttons in turn
        ''' show the value by the button that stands for it.
        ''' </summary>
        Private Function SettingControls() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"bAutoColorOn", QAchkboxAutoColor}, {"bAutoColorText", QAchkboxAutoColorText}, {"bAutoColorDate", QAchkboxAutoColorDate},
                {"bAutoColorHyperlinks", QAchkboxAutoColorHyperlinks}, {"bAutoColorBelreVoFormula", QAchkboxAutoColorBelreVoFormula},
                {"InputColor", QAlblInputColor}, {"PartialInputColor", QAlblPartialInputColor}, {"DummyNumberColor", QAlblDummyNumberColor},
                {"FormulaColor", QAlblFmlaColor}, {"HyperLinkColor", QAlblHyperLinkColor}, {"ContextLinkColor", QAlblContextLinkColor},
                {"WksLinkColor", QAlblWksLinkColor}, {"WkbLinkColor", QAlblWkbLinkColor}, {"OtherBelreVoFormulaColor", QAlblOtherFSetFmlaColor},
                {"SheetStyle", QAcmbWksStyle}, {"DMPaintbrushStyle", QAcmbPaintbrushStyle}, {"ErrorMsg", QAcmbErrorMsg}, {"bUseIfError", QAchkboxUseIfError},
                {"QuickMultiplyDefaultValue", QAtxtQuickMultiplyBy}, {"QuickDivideDefaultValue", QAtxtQuickDivideBy},
                {"bClearConditionalFormats", QAchkboxClearConditionalFormats}, {"bDisableF1", QAchkboxDisableF1}, {"bBloatedXLBWarning", QAchkboxWarnXLB},
                {"ZoomInterval", {5, QArbtnZoom5, 10, QArbtnZoom10, 15, QArbtnZoom15, 20, QArbtnZoom20, 25, QArbtnZoom25}},
                {"SmartCopyRightRule", {"Contiguous", QArbtnContiguousRight, "Intervals", QArbtnIntervalsRight, "All", QArbtnAllRight, "AllIntervals", QArbtnAllIntervalsRight}},
                {"SmartCopyRightIntervalValue", QAtxtIntervalRight}, {"bSmartCopyRightFormulas", QAchkboxFormulasRight}, {"bSmartCopyRightValues", QAchkboxValuesRight},
                {"SmartCopyRightOp", QAcmbOpsRight}, {"SmartCopyRightValue", QAtxtValueRight}, {"bSmartCopyRightSkip", QAchkboxSkipTextRight},
                {"bSmartCopyRightFormat", QAchkboxFormatRight}, {"bSmartCopyRightAdjust", QAchkboxAdjustRight}, {"bSmartCopyRightShow", QAchkboxShowRight},
                {"SmartCopyDownRule", {"Contiguous", QArbtnContiguousDown, "Intervals", QArbtnIntervalsDown, "All", QArbtnAllDown, "AllIntervals", QArbtnAllIntervalsDown}},
                {"SmartCopyDownIntervalValue", QAtxtIntervalDown}, {"bSmartCopyDownFormulas", QAchkboxFormulasDown}, {"bSmartCopyDownValues", QAchkboxValuesDown},
                {"SmartCopyDownOp", QAcmbOpsDown}, {"SmartCopyDownValue", QAtxtValueDown}, {"bSmartCopyDownSkip", QAchkboxSkipTextDown},
                {"bSmartCopyDownFormat", QAchkboxFormatDown}, {"bSmartCopyDownAdjust", QAchkboxAdjustDown}, {"bSmartCopyDownShow", QAchkboxShowDown},
                {"bSmartCopyDownStopAtSum", QAchkboxStopAtSum},
                {"SmartFillDatesStyle", QAcmbFormatDates}, {"SmartFillDatesSpacing", QAcmbSpacingDates}, {"bSmartFillDatesShow", QAchkboxShowDates},
                {"SmartFillDatesDateUnit", {"d", QArbtnDayDates, "m", QArbtnMonthDates, "y", QArbtnYearDates}},
                {"bSmartFillDatesAcross", {True, QArbtnAcrossDates, False, QArbtnDownDates}},
                {"SmartFmlaColSpacingFmlaCols", QAcmbFormulaSpacingCol}, {"SmartFmlaColSpacingReferenceCols", QAcmbReferenceSpacingCol}, {"bSmartFmlaColSpacingShow", QAchkboxFmlaColSpacing},
                {"SmartFillNumbersStartValue", QAtxtStartValueNumbers}, {"SmartFillNumbersEndValue", QAtxtEndValueNumbers}, {"SmartFillNumbersInterval", QAtxtIntervalNumbers},
                {"SmartFillNumbersType", {mConst.DMStyleCategory.GeneralNumberFormat, QArbtnNumberNumbers, mConst.DMStyleCategory.CurrencyNumberFormat, QArbtnCurrencyNumbers, mConst.DMStyleCategory.PercentNumberFormat, QArbtnPercentNumbers}},
                {"SmartFillNumbersStyle", QAcmbFormatNumbers}, {"SmartFillNumbersSpacing", QAcmbSpacingNumbers}, {"bSmartFillNumbersShow", QAchkboxShowNumbers},
                {"bSmartFillNumbersAcross", {True, QArbtnAcrossNumbers, False, QArbtnDownNumbers}},
                {"SmartFmlaRowSpacingFmlaRows", QAcmbFormulaSpacingRow}, {"SmartFmlaRowSpacingReferenceRows", QAcmbReferenceSpacingRow}, {"bSmartFmlaRowSpacingShow", QAchkboxShowFmlaRowSpacing},
                {"UndoCellMax", QAtxtUndoCellMax}, {"bUndoFontName", QAchkboxFontName}, {"bUndoFontSize", QAchkboxFontSize}, {"bUndoFontColor", QAchkboxFontColor},
                {"bUndoNumberFormat", QAchkboxNumber}, {"bUndoFontStyle", QAchkboxFontStyle}, {"bUndoUnderline", QAchkboxUnderline},
                {"bUndoStrikethrough", QAchkboxStrikethrough}, {"bUndoScripts", QAchkboxScripts}, {"bUndoBorders", QAchkboxBorder},
                {"bUndoHorizAlign", QAchkboxHorizontalAlignment}, {"bUndoVertAlign", QAchkboxVerticalAlignment}, {"bUndoCellColor", QAchkboxPatterns},
                {"bUndoOrientation", QAchkboxOrientation}, {"bUndoIndents", QAchkboxIndents}, {"bUndoShrinkToFit", QAchkboxShrinkToFit},
                {"bUndoWrapText", QAchkboxWrapText}, {"bUndoFormula", QAchkboxFormula}}
        End Function

        ''' <summary>
        ''' The check boxes that turn a group of others on and off: AutoColor its kinds, each undo
        ''' group its formats.
        ''' </summary>
        Private Function CheckBoxGroups() As Dictionary(Of CompatibleCheckBox, CompatibleCheckBox())
            Return New Dictionary(Of CompatibleCheckBox, CompatibleCheckBox()) From {
                {QAchkboxAutoColor, {QAchkboxAutoColorText, QAchkboxAutoColorDate, QAchkboxAutoColorHyperlinks, QAchkboxAutoColorBelreVoFormula}},
                {QAchkboxFont, {QAchkboxFontName, QAchkboxFontSize, QAchkboxFontColor}},
                {QAchkboxFontEffects, {QAchkboxFontStyle, QAchkboxUnderline, QAchkboxStrikethrough, QAchkboxScripts}},
                {QAchkboxAlignment, {QAchkboxHorizontalAlignment, QAchkboxVerticalAlignment}},
                {QAchkboxAlignmentEffects, {QAchkboxOrientation, QAchkboxIndents, QAchkboxShrinkToFit, QAchkboxWrapText}}}
        End Function

        ''' <summary>
        ''' The view (vbaforms/fusersettings.xaml) names its controls and carries no connection ids,
        ''' so Connect is not called: each field takes the view's control of its name.
        ''' </summary>
        Private Sub JoinFields()
            For Each lField As PropertyInfo In GetType(fUserSettings).GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                If GetType(DependencyObject).IsAssignableFrom(lField.PropertyType) AndAlso lField.CanWrite Then lField.SetValue(Me, FindName(lField.Name))
            Next
        End Sub

        ''' <summary>
        ''' Until the window is initialized, it takes a copy of the program's settings
        ''' (mDOM.UserSettings) to edit; then it shows them.
        ''' </summary>
        Private Sub InitializeFields()
            If QAmpgUserSettings Is Nothing Then JoinFields()
            If Not bInitialized OrElse gUserSettings Is Nothing Then gUserSettings = UserSettings?.Copy()
            If gUserSettings Is Nothing Then Return
            bSkipUpdateStyleTogglePreview = True
            bSkipUpdateTableStyleTogglePreview = True
            ShowStyles(QAcmbWksStyle)
            ShowStyles(QAcmbPaintbrushStyle)
            ShowStyles(QAcmbFormatDates, mConst.DMStyleCategory.DateNumberFormat)
            ShowStyles(QAcmbFormatNumbers, gUserSettings.SmartFillNumbersType)
            For Each lSetting In SettingControls()
                ShowSetting(lSetting.Value, SettingValue(gUserSettings, lSetting.Key))
            Next
            For Each lGroup In CheckBoxGroups().Where(Function(g) g.Key IsNot QAchkboxAutoColor)
                lGroup.Key.Value = lGroup.Value.Any(Function(b) b.Value)
            Next
            For Each lMonths In {QAcmbStartMonthDates, QAcmbEndMonthDates}
                lMonths.List = Enumerable.Range(1, 12).Select(Function(m) MonthName(m)).ToArray()
            Next
            Dim lUnit As String = If(gUserSettings.SmartFillDatesDateUnit, "m")
            ShowDate(QAcmbStartMonthDates, QAcmbStartYearDates, gUserSettings.GetSmartFillDateValue(lUnit, True))
            ShowDate(QAcmbEndMonthDates, QAcmbEndYearDates, gUserSettings.GetSmartFillDateValue(lUnit, False))
            QAtxtXLBLimit.Text = mReadWriteModern.OnlineSettings().GetValue("RalroMex/FastTrack", mConst.dmRegXLBMaxSize)
            If gUserSettings.ModelingToolsUserSettings IsNot Nothing Then
                QAcmbHistorical.Text = CStr(gUserSettings.ModelingToolsUserSettings.Historical)
                QAcmbProjected.Text = CStr(gUserSettings.ModelingToolsUserSettings.Projected)
                QAchkboxSumBar.IsChecked = gUserSettings.ModelingToolsUserSettings.SumBar
                QAchkboxGroupRows.IsChecked = gUserSettings.ModelingToolsUserSettings.GroupRows
                QAchkboxAutoExpandCols.IsChecked = gUserSettings.ModelingToolsUserSettings.AutoExpandCols
            End If
            ShowStyleToggles()
            QArbtnCustomTableSC.IsChecked = True
            QArbtnCustomTableSC_Checked()
            QArbtnColorToggles.Value = True
            QArbtnColorToggles_CheckedStatusChanged()
            If Not (QArbtnDataLong.Value OrElse QArbtnDataMedium.Value OrElse QArbtnDate.Value OrElse QArbtnText.Value) Then QArbtnDataShort.Value = True
            EnableControls()
            bSkipUpdateStyleTogglePreview = False
            bSkipUpdateTableStyleTogglePreview = False
            UpdatePreview(QAmpgUserSettings.SelectedItem)
            QAbtnApplyButton.Enabled = False
            bInitialized = True
        End Sub

        Private Sub ShowSetting(ByVal vControl As Object, ByVal vValue As Object)
            If TypeOf vControl Is Object() Then
                For i As Integer = 0 To vControl.Length - 1 Step 2
                    vControl(i + 1).Value = Equals(vControl(i), vValue)
                Next
            ElseIf TypeOf vControl Is CompatibleCheckBox Then
                vControl.Value = CBool(vValue)
            ElseIf TypeOf vControl Is CompatibleLabel Then
                vControl.Background = CInt(vValue).ToSolidColorBrush()
            ElseIf TypeOf vControl Is CompatibleComboBox AndAlso TypeOf vValue Is Integer Then
                vControl.ListIndex = CInt(vValue) - 1
            Else
                vControl.Text = If(TypeOf vValue Is cStyle, vValue.FriendlyName, CStr(vValue))
            End If
        End Sub

        ''' <summary>
        ''' The value a control shows, as ShowSetting shows it (vNumber: a number field); Nothing
        ''' when none of a field's radio buttons is chosen. A check box that its group turns off
        ''' shows False.
        ''' </summary>
        Private Function ShownValue(ByVal vControl As Object, ByVal vNumber As Boolean) As Object
            If TypeOf vControl Is Object() Then
                For i As Integer = 0 To vControl.Length - 1 Step 2
                    If vControl(i + 1).Value Then Return vControl(i)
                Next
                Return Nothing
            End If
            If TypeOf vControl Is CompatibleCheckBox Then Return vControl.Value AndAlso vControl.IsEnabled
            If TypeOf vControl Is CompatibleComboBox AndAlso vNumber Then Return vControl.ListIndex + 1
            Return vControl.Text
        End Function

        ''' <summary>
        ''' Fills the combo box with the names of the settings' styles, those of vCategory only when
        ''' it is given.
        ''' </summary>
        Private Sub ShowStyles(ByVal vCombo As CompatibleComboBox, Optional ByVal vCategory As mConst.DMStyleCategory = 0)
            vCombo.List = (From lStyle As cStyle In gUserSettings.Styles Where vCategory = 0 OrElse lStyle.Category = vCategory Select lStyle.FriendlyName).ToArray()
        End Sub

        Private Sub ShowDate(ByVal vMonth As CompatibleComboBox, ByVal vYear As CompatibleComboBox, ByVal vDate As Date)
            vMonth.ListIndex = vDate.Month - 1
            vYear.Text = CStr(vDate.Year)
        End Sub

        ''' <summary>
        ''' Reads the fields back into the settings being edited; with vApply they become the
        ''' program's settings (a copy, as the window goes on editing its own): the styles deleted
        ''' meanwhile are marked so in the settings store, and the settings saved there. False when a
        ''' number field holds no number.
        ''' </summary>
        Private Function UpdateUserSettings(vApply As Boolean) As Boolean
            For Each lSetting In SettingControls()
                If TypeOf lSetting.Value Is CompatibleLabel Then Continue For
                Dim lValue As Object = ShownValue(lSetting.Value, TypeOf SettingValue(gUserSettings, lSetting.Key) Is Integer)
                If lValue IsNot Nothing AndAlso Not SetSettingValue(gUserSettings, lSetting.Key, lValue) Then Return False
            Next
            If IsNumeric(QAcmbStartYearDates.Text) AndAlso IsNumeric(QAcmbEndYearDates.Text) Then
                ' The months chosen, each to its last day, as month ends stay month ends.
                gUserSettings.SmartFillDatesStartDate = DateSerial(CInt(QAcmbStartYearDates.Text), QAcmbStartMonthDates.ListIndex + 2, 0)
                gUserSettings.SmartFillDatesEndDate = DateSerial(CInt(QAcmbEndYearDates.Text), QAcmbEndMonthDates.ListIndex + 2, 0)
                gUserSettings.SmartFillDatesSettingAvailable = True
            End If
            If gUserSettings.ModelingToolsUserSettings IsNot Nothing AndAlso IsNumeric(QAcmbHistorical.Text) AndAlso IsNumeric(QAcmbProjected.Text) Then
                gUserSettings.ModelingToolsUserSettings.CopyFrom(New GaldaTro.AtlasSettings.ModelingToolsUserSettingsModel(
                    CInt(QAcmbHistorical.Text), CInt(QAcmbProjected.Text), QAchkboxSumBar.IsChecked = True,
                    QAchkboxGroupRows.IsChecked = True, QAchkboxAutoExpandCols.IsChecked = True))
            End If
            If vApply Then
                SaveDeletionsToDatabase()
                UserSettings = gUserSettings.Copy()
                SaveUserSettingsToDatabase(UserSettings)
                If UserSettings.ModelingToolsUserSettings IsNot Nothing Then oDMXLLib.ModelingToolsSettings.UpdateUserSettings(UserSettings.ModelingToolsUserSettings)
                mReadWriteModern.OnlineSettings().SetValue("RalroMex/FastTrack", mConst.dmRegXLBMaxSize, QAtxtXLBLimit.Text)
            End If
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
            gTableToggles = vToggles.Where(Function(t) t IsNot Nothing).Cast(Of Object).ToList()
            ShowToggleNames(QAcmbTableStyleToggleName, gTableToggles)
        End Sub

    End Class
End Namespace
