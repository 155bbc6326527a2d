Imports EvtaTra.UIControls.VBCompatibleControls
Imports Excel = Microsoft.Office.Interop.Excel

Namespace VbaForms

    ''' <summary>
    ''' The user settings window's cycle tabs: the style, table style and colour (or other value)
    ''' toggles, each tab's toggle chosen by name, its entries added, removed, moved up and down, the
    ''' toggle renamed, and a preview of its entries made in the scratch workbook.
    ''' </summary>
    Partial Public Class fUserSettings

        Private gStyleToggles As List(Of Object)
        Private gTableToggles As List(Of Object)
        Private gColorToggles As List(Of Object)

        ''' <summary>
        ''' The toggle a cycle tab edits (the selected tab's without vTab), the list that shows its
        ''' entries and the combo box that names the tab's toggles.
        ''' </summary>
        Private Function TabToggle(Optional ByVal vTab As Object = Nothing) As (Toggle As Object, Entries As CompatibleListBox, Names As CompatibleComboBox)
            vTab = If(vTab, QAmpgUserSettings.SelectedItem)
            If vTab Is QAtabStyleCycles Then Return (CurrentStyleToggle, QAlstStylesInToggle, QAcmbStyleToggleName)
            If vTab Is QAtabColorOtherCycles Then Return (CurrentColorToggle, QAlstColorsInToggle, QAcmbColorToggleName)
            Return (If(QArbtnEveryOtherSC.IsChecked = True, CObj(CurrentRowColumnStyleToggle), CurrentTableStyleToggle), QAlstTableStylesInToggle, QAcmbTableStyleToggleName)
        End Function

        Private Function AvailableTableStyles() As StyleBaseCollection
            Return If(QArbtnEveryOtherSC.IsChecked = True, gUserSettings.RowColumnStyles, gUserSettings.TableStyles)
        End Function

        Private Sub ShowToggleNames(ByVal vCombo As CompatibleComboBox, ByVal vToggles As List(Of Object))
            vCombo.List = vToggles.Select(Function(t) CStr(t.Name)).ToArray()
            If vToggles.Count > 0 Then vCombo.ListIndex = 0
        End Sub

        ''' <summary>
        ''' Lists the tab's toggle's entries, the 1-based vSelect chosen, and shows its preview.
        ''' </summary>
        Private Sub ShowEntries(ByVal vTab As Object, Optional ByVal vSelect As Integer = 0)
            With TabToggle(vTab)
                .Entries.SetList(If(.Toggle Is Nothing, New List(Of String), ToggleEntryNames(.Toggle)))
                .Entries.ListIndex = vSelect - 1
            End With
            UpdatePreview(vTab)
        End Sub

        Private Sub ShowStyleToggles()
            gStyleToggles = SettingToggles(gUserSettings, GetType(cStyleToggle))
            ShowToggleNames(QAcmbStyleToggleName, gStyleToggles)
            QAcmbStyleCategory.List = mConst.StyleCategories()
            QAcmbStyleCategory.ListIndex = 0
        End Sub

        Private Sub QAcmbStyleToggleName_Change() Handles QAcmbStyleToggleName.SelectionChanged
            CurrentStyleToggle = If(QAcmbStyleToggleName.ListIndex < 0, Nothing, gStyleToggles(QAcmbStyleToggleName.ListIndex))
            ShowEntries(QAtabStyleCycles)
        End Sub

        ''' <summary>
        ''' The styles of the category chosen (the categories count from 1).
        ''' </summary>
        Private Sub QAcmbStyleCategory_Change() Handles QAcmbStyleCategory.SelectionChanged
            QAlstAvailableStyles.SetList((From lStyle As cStyle In gUserSettings.Styles Where lStyle.Category = QAcmbStyleCategory.ListIndex + 1 Select lStyle.FriendlyName).ToList())
        End Sub

        Private Sub QAcmbTableStyleToggleName_Change() Handles QAcmbTableStyleToggleName.SelectionChanged
            Dim lToggle As Object = If(QAcmbTableStyleToggleName.ListIndex < 0, Nothing, gTableToggles(QAcmbTableStyleToggleName.ListIndex))
            If QArbtnEveryOtherSC.IsChecked = True Then CurrentRowColumnStyleToggle = lToggle Else CurrentTableStyleToggle = lToggle
            QAlstAvailableTableStyles.SetList(AvailableTableStyles().GetStyleNames())
            ShowEntries(QAtabTableStyleCycles)
        End Sub

        ''' <summary>
        ''' Colour toggles or the other value toggles (indents, row heights, column widths): a
        ''' colour to add is picked, another value typed; only colours have a preview.
        ''' </summary>
        Private Sub QArbtnColorToggles_CheckedStatusChanged() Handles QArbtnColorToggles.CheckedStatusChanged
            gColorToggles = SettingToggles(gUserSettings, GetType(cLongToggle), "MyColor", Not QArbtnColorToggles.Value)
            QAlblNewColor.Caption = If(QArbtnColorToggles.Value, "Add picks the color.", "Value to add:")
            QAtxtNumberInput.Visible = Not QArbtnColorToggles.Value
            lblNoPreview.Visible = Not QArbtnColorToggles.Value
            ShowToggleNames(QAcmbColorToggleName, gColorToggles)
        End Sub

        Private Sub QAcmbColorToggleName_Change() Handles QAcmbColorToggleName.SelectionChanged
            CurrentColorToggle = If(QAcmbColorToggleName.ListIndex < 0, Nothing, gColorToggles(QAcmbColorToggleName.ListIndex))
            ShowEntries(QAtabColorOtherCycles)
        End Sub

        ''' <summary>
        ''' Adds the style (or table style) chosen in the tab's list of those available, or a colour
        ''' picked, or the value typed, to the end of the tab's toggle.
        ''' </summary>
        Private Sub QAbtnAdd_Click() Handles QAbtnAddStyle.Click, QAbtnAddTableStyle.Click, QAbtnAddColor.Click
            Dim lEntry As Object = Nothing
            Dim lColor As Integer
            If QAmpgUserSettings.SelectedItem Is QAtabStyleCycles Then
                lEntry = gUserSettings.Styles.Item(QAlstAvailableStyles.Value)
            ElseIf QAmpgUserSettings.SelectedItem Is QAtabTableStyleCycles Then
                lEntry = AvailableTableStyles().Item(QAlstAvailableTableStyles.Value)
            ElseIf QArbtnColorToggles.Value Then
                If DMVBLibB.iWinAPI.GetColorFromUser(lColor) Then lEntry = lColor
            ElseIf IsNumeric(QAtxtNumberInput.Text) Then
                lEntry = CInt(QAtxtNumberInput.Text)
            End If
            With TabToggle()
                If lEntry Is Nothing OrElse .Toggle Is Nothing OrElse Not AddToggleEntry(.Toggle, lEntry) Then Return
                ShowEntries(QAmpgUserSettings.SelectedItem, ToggleEntryNames(.Toggle).Count)
            End With
            EnableApply()
        End Sub

        Private Sub QAbtnRemove_Click() Handles QAbtnRemoveStyle.Click, QAbtnRemoveTableStyle.Click, QAbtnRemoveColor.Click
            With TabToggle()
                If .Toggle Is Nothing OrElse .Entries.ListIndex < 0 Then Return
                RemoveToggleEntry(.Toggle, .Entries.ListIndex + 1)
            End With
            ShowEntries(QAmpgUserSettings.SelectedItem)
            EnableApply()
        End Sub

        Private Sub QAbtnMoveUp_Click() Handles QAbtnMoveUpStyle.Click, QAbtnMoveUpTableStyle.Click, QAbtnMoveUpColor.Click
            MoveEntry(True)
        End Sub

        Private Sub QAbtnMoveDown_Click() Handles QAbtnMoveDownStyle.Click, QAbtnMoveDownTableStyle.Click, QAbtnMoveDownColor.Click
            MoveEntry(False)
        End Sub

        Private Sub MoveEntry(ByVal vUp As Boolean)
            With TabToggle()
                If .Toggle Is Nothing OrElse .Entries.ListIndex < 0 Then Return
                ShowEntries(QAmpgUserSettings.SelectedItem, MoveToggleEntry(.Toggle, .Entries.ListIndex + 1, vUp))
            End With
            EnableApply()
        End Sub

        Private Sub QAbtnRename_Click() Handles QAbtnRenameStyleToggle.Click, QAbtnRenameTableStyleToggle.Click, QAbtnRenameColorToggle.Click
            With TabToggle()
                If .Toggle Is Nothing Then Return
                Dim lName As String = InputBox("The cycle's new name:", "Rename", .Toggle.Name)
                If lName = "" Then Return
                .Toggle.Name = lName
                Dim lIndex As Integer = .Names.ListIndex
                .Names.Items(lIndex) = lName
                .Names.ListIndex = lIndex
            End With
            EnableApply()
        End Sub

        ''' <summary>
        ''' Deletes the style chosen among those available: from the settings' styles, the style
        ''' toggles and the table styles' parts.
        ''' </summary>
        Private Sub QAbtnDeleteStyle_Click() Handles QAbtnDeleteStyle.Click
            Dim lStyle As cStyle = gUserSettings.Styles.Item(QAlstAvailableStyles.Value)
            If lStyle Is Nothing Then Return
            gUserSettings.Styles.Collection.Remove(lStyle.FriendlyName)
            For Each lToggle As cStyleToggle In gStyleToggles
                If lToggle.Styles.Collection.Contains(lStyle.FriendlyName) Then lToggle.Styles.Collection.Remove(lStyle.FriendlyName)
            Next
            For Each lTableStyle As cTableStyle In gUserSettings.TableStyles
                ClearStyleFromTableStyle(lStyle, lTableStyle)
            Next
            QAcmbStyleCategory_Change()
            ShowEntries(QAtabStyleCycles)
            EnableApply()
        End Sub

        ''' <summary>
        ''' Deletes the table (or row/column) style chosen among those available, from the settings
        ''' and the toggles.
        ''' </summary>
        Private Sub QAbtnDeleteTableStyle_Click() Handles QAbtnDeleteTableStyle.Click
            Dim lStyle As StyleBase = AvailableTableStyles().Item(QAlstAvailableTableStyles.Value)
            If lStyle Is Nothing Then Return
            AvailableTableStyles().Styles.Remove(lStyle.Name)
            For Each lToggle As StyleToggleBase In gTableToggles
                If GetTableOrRowColumnStylesFromToggle(lToggle).Styles.Contains(lStyle.Name) Then GetTableOrRowColumnStylesFromToggle(lToggle).Styles.Remove(lStyle.Name)
            Next
            QAcmbTableStyleToggleName_Change()
            EnableApply()
        End Sub

        Private Sub QAbtnCreateStyle_Click() Handles QAbtnCreateStyle.Click
            EditStyle(Nothing)
        End Sub

        Private Sub QAbtnEditStyle_Click() Handles QAbtnEditStyle.Click
            Dim lStyle As cStyle = gUserSettings.Styles.Item(QAlstAvailableStyles.Value)
            If lStyle IsNot Nothing Then EditStyle(lStyle)
        End Sub

        ''' <summary>
        ''' Opens the style window on the style, on a new one of the category shown for none; the
        ''' style it puts among the settings' styles in the old one's place takes that place in the
        ''' style toggles and the table styles too (with Save As New the old one stays), and its
        ''' category's styles are shown.
        ''' </summary>
        Private Sub EditStyle(ByVal vStyle As cStyle)
            Dim lForm As New fCreateStyle()
            lForm.Init(gUserSettings.Styles, vStyle, QAcmbStyleCategory.ListIndex + 1, ScratchPadWorkbook)
            lForm.ShowDialog()
            If lForm.NewStyle Is Nothing Then Return
            If vStyle IsNot Nothing AndAlso gUserSettings.Styles.Item(vStyle.FriendlyName) IsNot vStyle Then FollowStyle(gUserSettings, vStyle, lForm.NewStyle)
            QAcmbStyleCategory.ListIndex = lForm.NewStyle.Category - 1
            QAcmbStyleCategory_Change()
            ShowEntries(QAtabStyleCycles)
            EnableApply()
        End Sub

        Private Sub QAbtnNewTableStyle_Click() Handles QAbtnNewTableStyle.Click
            EditTableStyle(Nothing)
        End Sub

        Private Sub QAbtnEditTableStyle_Click() Handles QAbtnEditTableStyle.Click
            Dim lStyle As StyleBase = AvailableTableStyles().Item(QAlstAvailableTableStyles.Value)
            If lStyle IsNot Nothing Then EditTableStyle(lStyle)
        End Sub

        ''' <summary>
        ''' Opens the table style window (row/column style window for every other row or column) on
        ''' the style, on none for a new one; the style it puts among those available in the old
        ''' one's place takes that place in the toggles too (with Save As New the old one stays).
        ''' </summary>
        Private Sub EditTableStyle(ByVal vStyle As StyleBase)
            Dim lNewStyle As StyleBase
            If QArbtnEveryOtherSC.IsChecked = True Then
                Dim lForm As New fCreateRowColumnStyle(gUserSettings, vStyle, ScratchPadWorkbook)
                lForm.ShowDialog()
                lNewStyle = lForm.NewStyle
            Else
                Dim lForm As New fCreateTableStyle(gUserSettings, vStyle, ScratchPadWorkbook)
                lForm.ShowDialog()
                lNewStyle = lForm.NewStyle
            End If
            If lNewStyle Is Nothing Then Return
            If vStyle IsNot Nothing AndAlso AvailableTableStyles().Item(vStyle.Name) IsNot vStyle Then FollowStyle(gUserSettings, vStyle, lNewStyle)
            QAcmbTableStyleToggleName_Change()
            EnableApply()
        End Sub

        Private Sub PreviewData_Click() Handles QArbtnDataLong.Click, QArbtnDataMedium.Click, QArbtnDataShort.Click, QArbtnDate.Click, QArbtnText.Click
            UpdatePreview(QAtabStyleCycles)
        End Sub

        ''' <summary>
        ''' The sample the style preview shows, as its option buttons choose.
        ''' </summary>
        Private Function PreviewSample() As Object
            Return mUserSettingsForm.PreviewSample(QArbtnDataLong.Value, QArbtnDataMedium.Value, QArbtnDate.Value, QArbtnText.Value)
        End Function

        ''' <summary>
        ''' The preview of a cycle tab's toggle, once the tab has been shown: the sample in each
        ''' style, a small table in each table (or row/column) style, a cell in each colour.
        ''' </summary>
        Private Sub UpdatePreview(ByVal vTab As Object)
            If vTab Is QAtabStyleCycles AndAlso bStylePreviewsGenerated AndAlso Not bSkipUpdateStyleTogglePreview Then
                ShowPreview(imgStyleTogglePreview, CurrentStyleToggle, 1, 1, Sub(vCells, vStyle)
                                                                               vCells.Value = PreviewSample()
                                                                               vStyle.Apply(vCells)
                                                                           End Sub)
            ElseIf vTab Is QAtabTableStyleCycles AndAlso bTablePreviewsGenerated AndAlso Not bSkipUpdateTableStyleTogglePreview Then
                Dim lOrientation = If(CurrentRowColumnStyleToggle Is gUserSettings.ColumnStyleToggle1, cRowColumnStyleToggle.Orientation.Column, cRowColumnStyleToggle.Orientation.Row)
                ShowPreview(imgTableStyleTogglePreview, TabToggle(vTab).Toggle, 6, 4, Sub(vCells, vStyle)
                                                                                         vCells.Resize(5).Value = 100
                                                                                         vStyle.Apply(New StyleInformation(vCells.Resize(5), 0, lOrientation))
                                                                                     End Sub)
            ElseIf vTab Is QAtabColorOtherCycles AndAlso QArbtnColorToggles.Value Then
                ShowPreview(imgColorTogglePreview, CurrentColorToggle, 1, 1, Sub(vCells, vColor) vCells.Interior.Color = vColor)
            End If
        End Sub

        ''' <summary>
        ''' Puts the toggle's entries in turn on the scratch workbook's sheet, a block of vRows rows
        ''' each (GetOffset), and shows Excel's picture of them in the image.
        ''' </summary>
        Private Sub ShowPreview(ByVal vImage As CompatibleImage, ByVal vToggle As Object, ByVal vRows As Integer, ByVal vColumns As Integer, ByVal vFill As Action(Of Excel.Range, Object))
            vImage.Clear()
            Dim lSheet As Excel.Worksheet = ScratchPadWorkbook?.Workbook()?.Worksheets(1)
            If lSheet Is Nothing OrElse vToggle Is Nothing Then Return
            Dim lEntries As Collection = ToggleEntries(vToggle)
            If lEntries.Count = 0 Then Return
            lSheet.Cells.Clear()
            For i As Integer = 1 To lEntries.Count
                vFill(lSheet.Cells(GetOffset(i, vRows), 1).Resize(vRows, vColumns), lEntries(i))
            Next
            lSheet.Cells(1, 1).Resize(GetOffset(lEntries.Count, vRows) + vRows - 1, vColumns).CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlBitmap)
            vImage.SetImageFromClipboard()
        End Sub

    End Class
End Namespace
