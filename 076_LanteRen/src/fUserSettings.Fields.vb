Imports System.Reflection
Imports System.Windows
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities.ExtensionMethods

''' <summary>
''' The user settings window's fields: joined to the view's named controls, loaded from the user's
''' settings (mPL.ReadSetting), written back through the view model on OK; each tab's Defaults
''' button drops the user's values of that tab's settings, so each reader's own default applies.
''' </summary>
Partial Public Class fUserSettings
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' The view (VBA Forms/fUserSettings.xaml) names its controls and carries no connection ids, so
    ''' this is not called: InitializeFields joins the fields to the named controls.
    ''' </summary>
    Public Sub Connect(connectionId As Integer, target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
    End Sub

    ''' <summary>The General tab's settings, by the control that shows each.</summary>
    Private Function GeneralSettings() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {mConst.dmRegLinkHighlightColor, QAlblLinkHighlightColor}, {mConst.dmRegActiveGraphFieldHighLightColor, QAlblActiveGraphFieldHighLightColor},
            {mConst.dmRegHighlightLeftEdgeOnly, QAchkboxLeftEdge}, {mConst.dmRegKeepWithNext, QAchkboxKeepWithNext},
            {mConst.dmRegInsertExhibitInfo, {QArbtnInsertExhibitInfoAlways, QArbtnInsertExhibitInfoNever, QArbtnInsertExhibitInfoPrompt}}}
    End Function

    ''' <summary>The Pictures tab's settings (the picture colours apart: PictureColors).</summary>
    Private Function PicturesSettings() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {mConst.dmRegRemoveOSBorder, QAchkboxRemOSBorder_A2}, {mConst.dmRegOKBitmap, QAchkboxOKBitmap_A5},
            {mConst.dmRegCopyWithXLPrinter, QAchkboxXLPrinter}, {mConst.dmRegCopyWithXLChartPrinter, QAchkboxXLPrinterCharts},
            {mConst.dmRegScaleInterval, QAtxtScaleInterval}, {mConst.dmRegScaleUpToFit, QAchkboxScaleUpToFit}, {mConst.dmRegWordPageConstrains, QAchkboxPageConstrains_A6},
            {mConst.dmRegWordResizeImportXLS, QAcmbImportXLS_C1}, {mConst.dmRegWordResizeImportXLC, QAcmbImportXLC_C2}, {mConst.dmRegWordResizeImportPPT, QAcmbImportPPT_C3},
            {mConst.dmRegWordResizeEditXLS, QAcmbEditXLS_C4}, {mConst.dmRegWordResizeEditXLC, QAcmbEditXLC_C5}, {mConst.dmRegWordResizeEditPPT, QAcmbEditPPT_C6},
            {mConst.dmRegWordResizeUpdateXLS, QAcmbUpdateXLS_C7}, {mConst.dmRegWordResizeUpdateXLC, QAcmbUpdateXLC_C8}, {mConst.dmRegWordResizeUpdatePPT, QAcmbUpdatePPT_C9},
            {mConst.dmRegWordRecropImportXLS, QAchkboxCropImportXLS_C10}, {mConst.dmRegWordRecropImportXLC, QAchkboxCropImportXLC_C11}, {mConst.dmRegWordRecropImportPPT, QAchkboxCropImportPPT_C12},
            {mConst.dmRegWordRecropEditXLS, QAchkboxCropEditXLS_C13}, {mConst.dmRegWordRecropEditXLC, QAchkboxCropEditXLC_C14}, {mConst.dmRegWordRecropEditPPT, QAchkboxCropEditPPT_C15},
            {mConst.dmRegWordRecropUpdateXLS, QAchkboxCropUpdateXLS_C16}, {mConst.dmRegWordRecropUpdateXLC, QAchkboxCropUpdateXLC_C17}, {mConst.dmRegWordRecropUpdatePPT, QAchkboxCropUpdatePPT_C18},
            {mConst.dmRegResizeBySizeWidthOnly, QAchkboxResizeBySizeWidthOnly}}
    End Function

    ''' <summary>The Word Tables tab's settings.</summary>
    Private Function WordTablesSettings() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {mConst.dmRegTableReinsertTabs, QAchkboxReinsertTabs_B1}, {mConst.dmRegTableStripSpaces, QAchkboxStripSpaces_B2},
            {mConst.dmRegWordMergeMerge, QAchkboxMergeMerge_B3}, {mConst.dmRegWordMergeExtend, QAchkboxMergeExtend_B4},
            {mConst.dmRegWordTableMovePercent, QAchkboxMovePercent_B5}, {mConst.dmRegWordTableRemoveSymbolInCol, QAchkboxSymbolColLabel_B6},
            {mConst.dmRegUseParensForNegative, QAchkboxNumFormatNegParen}, {mConst.dmRegNumFormatsOutsideParens, QAchkboxOutsideParens},
            {mConst.dmRegTableFontNormal, QAchkboxFontNormal_B8}, {mConst.dmRegTableStripFormats, QAchkboxStripFormats_B9},
            {mConst.dmRegTableLeftAlign, QAchkboxLeftAlign_B10}, {mConst.dmRegWordTableClearFillColor, QAchkboxClearFill_B11},
            {mConst.dmRegCustomFormatting, QAchkboxCustomFormatting}, {mConst.dmRegCustomFormattingMacro, QAtxtCustomFormattingMacro},
            {mConst.dmRegTableNoPadding, QAchkboxNoPadding_B12}, {mConst.dmRegTableAutoResize, QAchkboxAutoResize_B13}, {mConst.dmRegTableAutoHeight, QAchkboxAutoHeight_B14},
            {mConst.dmRegTableKillBlankRows, QAchkboxKillBlankRows_B15}, {mConst.dmRegTableKillBlankCols, QAchkboxKillBlankCols_B16},
            {mConst.dmRegApplyFontFormatting, QAchkboxApplyFontFormatting}, {mConst.dmRegApplyParagraphAlignment, QAchkboxApplyParagraphAlignment},
            {mConst.dmRegUnderlineAllHeaderCells, QArbtnUnderlineAllHeaderCells},
            {mConst.dmRegWordTableStdThresh, QAcmbStdThresh_D1}, {mConst.dmRegWordTableTwoColThresh, QAcmbTwoColThresh_D2}, {mConst.dmRegWordTableLandThresh, QAcmbLandThresh_D3},
            {mConst.dmRegWordTableStdLargeWidth, QAcmbStdLargeWidth_D4}, {mConst.dmRegWordTableTwoColLargeWidth, QAcmbTwoColLargeWidth_D5}, {mConst.dmRegWordTableLandLargeWidth, QAcmbLandLargeWidth_D6},
            {mConst.dmRegWordTableStdRegWidth, QAcmbStdRegWidth_D7}, {mConst.dmRegWordTableTwoColRegWidth, QAcmbTwoColRegWidth_D8}, {mConst.dmRegWordTableLandRegWidth, QAcmbLandRegWidth_D9},
            {mConst.dmRegNormalTablePadding, QAcmbNormPadding_D10}, {mConst.dmRegNormalTableVertPadding, QAcmbNormalVertPadding},
            {mConst.dmRegNormalTableHeaderFontSize, QAcmbNormalHeaderFontSize_D11}, {mConst.dmRegNormalTableHeaderRowHeight, QAcmbNormalHeaderRowHeight},
            {mConst.dmRegNormalTableFont, QAcmbNormalBodyFontName}, {mConst.dmRegAsianNormalTableFont, QAcmbAsianNormalBodyFontName},
            {mConst.dmRegNormalTableFontSize, QAcmbNormalBodyFontSize}, {mConst.dmRegNormalTableFontBold, QAchkboxNormalBodyFontBold},
            {mConst.dmRegNormalTableFontItalics, QAchkboxNormalBodyFontItalic}, {mConst.dmRegNormalTableBodyRowHeight, QAcmbNormalBodyRowHeight},
            {mConst.dmRegLargeTablePadding, QAcmbLargePadding_D13}, {mConst.dmRegLargeTableVertPadding, QAcmbLargeVertPadding},
            {mConst.dmRegLargeTableHeaderFontSize, QAcmbLargeHeaderFontSize_D14}, {mConst.dmRegLargeTableHeaderRowHeight, QAcmbLargeHeaderRowHeight},
            {mConst.dmRegLargeTableFont, QAcmbLargeBodyFontName}, {mConst.dmRegAsianLargeTableFont, QAcmbAsianLargeBodyFontName},
            {mConst.dmRegLargeTableFontSize, QAcmbLargeBodyFontSize}, {mConst.dmRegLargeTableFontBold, QAchkboxLargeBodyFontBold},
            {mConst.dmRegLargeTableFontItalics, QAchkboxLargeBodyFontItalic}, {mConst.dmRegLargeTableBodyRowHeight, QAcmbLargeBodyRowHeight},
            {mConst.dmRegTabbedTableHeaderFontSize, QAcmbTabbedHeaderFontSize}, {mConst.dmRegTabbedTableHeaderRowHeight, QAcmbTabbedHeaderRowHeight},
            {mConst.dmRegTabbedTableFont, QAcmbTabbedBodyFontName}, {mConst.dmRegAsianTabbedTableFont, QAcmbAsianTabbedBodyFontName},
            {mConst.dmRegTabbedTableFontSize, QAcmbTabbedBodyFontSize}, {mConst.dmRegTabbedTableFontBold, QAchkboxTabbedBodyFontBold},
            {mConst.dmRegTabbedTableFontItalics, QAchkboxTabbedBodyFontItalic}, {mConst.dmRegTabbedTableBodyRowHeight, QAcmbTabbedBodyRowHeight},
            {mConst.dmRegPreserveNumberFormatting, {QArbtnNumFormatAlways, QArbtnNumFormatNever, QArbtnNumFormatPrompt}},
            {mConst.dmRegPreserveCurrencyFormats, QAchkboxNumFormatCurrency}, {mConst.dmRegPreserveMultipleFormats, QAchkboxNumFormatMultiple},
            {mConst.dmRegPreservePercentFormats, QAchkboxNumFormatPercent}, {mConst.dmRegPreserveDecimalPadding, QAchkboxNumFormatDecimal},
            {mConst.dmRegTableUpdateCaseInsensitive, QAchkboxCaseInsensitive}}
    End Function

    ''' <summary>
    ''' The picture colours, by the check box that says a colour is set and the label that shows it:
    ''' the back and border colours are the user's settings, the font colour DMLinkLib's.
    ''' </summary>
    Private Function PictureColors() As Dictionary(Of String, (CompatibleCheckBox, CompatibleLabel))
        Return New Dictionary(Of String, (CompatibleCheckBox, CompatibleLabel)) From {
            {mConst.dmRegPictureBackColor, (QAchkboxBackColor, QAlblBackColor)}, {mConst.dmRegPictureBorderColor, (QAchkboxBorderColor, QAlblBorderColor)}}
    End Function

    ''' <summary>
    ''' Joins each field to the view's control of its name, then shows the user's settings.
    ''' </summary>
    Private Sub InitializeFields()
        For Each lField As PropertyInfo In GetType(fUserSettings).GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
            If GetType(DependencyObject).IsAssignableFrom(lField.PropertyType) AndAlso lField.CanWrite Then lField.SetValue(Me, FindName(lField.Name))
        Next
        For Each lTab In {GeneralSettings(), PicturesSettings(), WordTablesSettings()}
            For Each lSetting In lTab
                ShowSetting(lSetting.Value, mPL.ReadSetting(lSetting.Key, Nothing))
            Next
        Next
        For Each lColor In PictureColors()
            ShowColor(lColor.Value.Item1, lColor.Value.Item2, mPL.ReadSetting(lColor.Key, Nothing))
        Next
        ShowColor(QAchkboxColor_A1, QAlblFontColor, If(mPL.PictureFontColor() = DMVBLibB.mConst.dmColorUnchanged, Nothing, CObj(mPL.PictureFontColor())))
        QAchkboxXLPrinterChanged()
        QAchkboxXLPrinterChartsChanged()
        QAchkboxCustomFormatting_Click()
        QAchkboxAdmin.Value = DMVBLibB.SettingTools.AccessLevel >= DMVBLibB.mdlDMEnum.xAccessLevel.Admin
    End Sub

    ''' <summary>
    ''' A check box shows a True setting ticked; a colour label shows an OLE colour; radio buttons
    ''' show Always, Never and Prompt as yes, no and null (an All/Merged pair: True ticks All);
    ''' text and combo boxes show the text. A setting the user has not set shows blank.
    ''' </summary>
    Private Sub ShowSetting(vControl As Object, vValue As Object)
        If TypeOf vControl Is CompatibleCheckBox Then
            vControl.Value = CBool(If(vValue, False))
        ElseIf TypeOf vControl Is CompatibleLabel Then
            vControl.Background = If(vValue Is Nothing, Nothing, CInt(vValue).ToSolidColorBrush())
        ElseIf TypeOf vControl Is CompatibleRadioButton() Then
            Dim lChoice As mConst.dmYesNoNull = CType(CInt(If(vValue, mConst.dmYesNoNull.dmNull)), mConst.dmYesNoNull)
            vControl(0).Value = lChoice = mConst.dmYesNoNull.dmYes
            vControl(1).Value = lChoice = mConst.dmYesNoNull.dmNo
            vControl(2).Value = lChoice = mConst.dmYesNoNull.dmNull
        ElseIf TypeOf vControl Is CompatibleRadioButton Then
            QArbtnUnderlineAllHeaderCells.Value = CBool(If(vValue, False))
            QArbtnUnderlineMergedHeaderCells.Value = Not QArbtnUnderlineAllHeaderCells.Value
        Else
            vControl.Text = CStr(If(vValue, ""))
        End If
    End Sub

    ''' <summary>The setting a control shows, as ShowSetting shows it.</summary>
    Private Function SettingValue(vControl As Object) As Object
        If TypeOf vControl Is CompatibleCheckBox OrElse TypeOf vControl Is CompatibleRadioButton Then Return CBool(vControl.Value)
        If TypeOf vControl Is CompatibleLabel Then Return If(vControl.Background Is Nothing, "", CObj(CType(vControl.Background, Windows.Media.Brush).ToVbColor()))
        If TypeOf vControl Is CompatibleRadioButton() Then
            Return CInt(If(vControl(0).Value, mConst.dmYesNoNull.dmYes, If(vControl(1).Value, mConst.dmYesNoNull.dmNo, mConst.dmYesNoNull.dmNull)))
        End If
        Return CStr(vControl.Text)
    End Function

    Private Sub ShowColor(vCheckBox As CompatibleCheckBox, vLabel As CompatibleLabel, vValue As Object)
        vCheckBox.Value = vValue IsNot Nothing
        ShowSetting(vLabel, vValue)
        vLabel.Visible = vCheckBox.Value
    End Sub

    Private Function ColorValue(vCheckBox As CompatibleCheckBox, vLabel As CompatibleLabel) As Object
        Return If(vCheckBox.Value, SettingValue(vLabel), "")
    End Function

    ''' <summary>
    ''' The controls' settings go to the view model, which writes them through mPL; the picture
    ''' font colour goes to DMLinkLib (none when unticked).
    ''' </summary>
    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        For Each lTab In {GeneralSettings(), PicturesSettings(), WordTablesSettings()}
            For Each lSetting In lTab
                _viewModel.Settings(lSetting.Key) = SettingValue(lSetting.Value)
            Next
        Next
        For Each lColor In PictureColors()
            _viewModel.Settings(lColor.Key) = ColorValue(lColor.Value.Item1, lColor.Value.Item2)
        Next
        _viewModel.SubmitChanges()
        mDOM.oDMLinkLib.iConst.SetPictureFontColor(CStr(ColorValue(QAchkboxColor_A1, QAlblFontColor)))
        If QAchkboxAdmin.Value <> (DMVBLibB.SettingTools.AccessLevel >= DMVBLibB.mdlDMEnum.xAccessLevel.Admin) Then
            DMVBLibB.SettingTools.AccessLevel = If(QAchkboxAdmin.Value, DMVBLibB.mdlDMEnum.xAccessLevel.Admin, DMVBLibB.mdlDMEnum.xAccessLevel.User)
        End If
        Cancelled = False
        Close()
    End Sub

    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        Cancelled = True
        Close()
    End Sub

    ''' <summary>Each Defaults button drops the user's values of its tab's settings and shows the tab again.</summary>
    Private Sub RestoreDefaults(vSettings As IEnumerable(Of String))
        _viewModel.RestoreDefaults(vSettings)
        InitializeFields()
    End Sub

    Private Sub QAbtnDefaultsGeneral_Click() Handles QAbtnDefaultsGeneral.Click
        RestoreDefaults(GeneralSettings().Keys)
    End Sub

    Private Sub QAbtnDefaultsPictures_Click() Handles QAbtnDefaultsPictures.Click
        mDOM.oDMLinkLib.iConst.SetPictureFontColor("")
        RestoreDefaults(PicturesSettings().Keys.Concat(PictureColors().Keys))
    End Sub

    Private Sub QAbtnDefaultsWordTables_Click() Handles QAbtnDefaultsWordTables.Click
        RestoreDefaults(WordTablesSettings().Keys)
    End Sub

    ''' <summary>Drops the link records whose table or text is gone from the active document.</summary>
    Private Sub QAbtnCleanDocs_A7_Click() Handles QAbtnCleanDocs_A7.Click
        mWordLink.CleanUpRecords(mDOM.HostApp.ActiveDocument)
    End Sub

    ''' <summary>The colour labels: a double click lets the user choose the colour (030's colour dialog).</summary>
    Private Sub ColorLabel_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles QAlblLinkHighlightColor.MouseDoubleClick, QAlblActiveGraphFieldHighLightColor.MouseDoubleClick, QAlblFontColor.MouseDoubleClick, QAlblBackColor.MouseDoubleClick, QAlblBorderColor.MouseDoubleClick
        Dim lLabel As CompatibleLabel = DirectCast(sender, CompatibleLabel)
        Dim lColor As Integer = If(lLabel.Background Is Nothing, 0, lLabel.Background.ToVbColor())
        If DMVBLibB.iWinAPI.GetColorFromUser(lColor) Then lLabel.Background = lColor.ToSolidColorBrush()
    End Sub

    ''' <summary>The back and border colour labels show only while their colour is set.</summary>
    Private Sub QAchkboxBackColor_Changed() Handles QAchkboxBackColor.Changed
        QAlblBackColor.Visible = QAchkboxBackColor.Value
    End Sub

    Private Sub QAchkboxBorderColor_Changed() Handles QAchkboxBorderColor.Changed
        QAlblBorderColor.Visible = QAchkboxBorderColor.Value
    End Sub

    ''' <summary>
    ''' The Admin box is the user's access level (030's SettingTools, written on OK): ticking it,
    ''' unless the user is an administrator already, takes the administrator's password (030's
    ''' access level window); without it the box is cleared again.
    ''' </summary>
    Private Sub QAchkboxAdmin_Changed() Handles QAchkboxAdmin.Changed
        If Not QAchkboxAdmin.Value OrElse DMVBLibB.SettingTools.AccessLevel >= DMVBLibB.mdlDMEnum.xAccessLevel.Admin Then Return
        Dim lForm As New DMVBLibB.fAccessLevel(HWnd) With {.AccessLevel = DMVBLibB.SettingTools.AccessLevel, .MsgBoxCaption = DMVBLibB.mConst.dmPlainCaption,
            .AdminPassword = mDOM.oDMVBLib.iProduct.DMProductGetRegKeyValueStr(DMVBLibB.mConst.dmRegAdminPassword)}
        lForm.ShowDialog()
        QAchkboxAdmin.Value = lForm.DialogResult.GetValueOrDefault() AndAlso lForm.AccessLevel >= DMVBLibB.iEnum.ConstAccessLevel.AdminLevel
    End Sub

    ''' <summary>
    ''' A percent sign moved out of a table's cells leaves no percent format to keep: moving it and
    ''' keeping percent formats exclude each other.
    ''' </summary>
    Private Sub QAchkboxMovePercent_B5_Changed() Handles QAchkboxMovePercent_B5.Changed
        If QAchkboxMovePercent_B5.Value Then QAchkboxNumFormatPercent.Value = False
    End Sub

    Private Sub QAchkboxNumFormatPercent_Changed() Handles QAchkboxNumFormatPercent.Changed
        If QAchkboxNumFormatPercent.Value Then QAchkboxMovePercent_B5.Value = False
    End Sub

    Private Sub QAbtnExhibitSettings_Click() Handles QAbtnExhibitSettings.Click
        Call New fExhibitSettings(HWnd).ShowDialog()
    End Sub

    ''' <summary>The custom formatting macro is usable only while custom formatting is ticked.</summary>
    Private Sub QAchkboxCustomFormatting_Click() Handles QAchkboxCustomFormatting.Click
        QAtxtCustomFormattingMacro.Enabled = QAchkboxCustomFormatting.Value
    End Sub
End Class
