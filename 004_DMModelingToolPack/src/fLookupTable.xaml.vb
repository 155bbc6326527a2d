Imports BelreVo.Utilities.Office.Excel
Imports EvtaTra
Imports EvtaTra.DMConstants
Imports EvtaTra.Extensions

Public Partial Class fLookupTable
    Inherits EvtaTra.UIControls.RefCellPickerWindow

    Dim ActiveWkb As Microsoft.Office.Interop.Excel.Workbook
    Public Cases As System.Collections.ObjectModel.ObservableCollection(Of LookupTableCase)
    Public HoldStack As Boolean

    Public TitleFont As Object
    Public CaseFont As Object
    Public TriggerFont As Object
    Public BottomRowFont As Object

    Dim bInitialized As Boolean
    Const gLookupTableSuffix As String = " Lookup"

    Const dmRegFormPrefix As String = "zzfLookupTable_"

    Const dmRegTitleFormula As String = "TitleFormula"
    Const dmRegCaseNumbers As String = "CaseNumbers"
    Const dmRegGroupRows As String = "GroupRows"
    Const dmRegBorders As String = "Borders"

    Const dmRegTitleFont As String = "TitleFont"
    Const dmRegCaseFont As String = "CaseFont"
    Const dmRegTriggerFont As String = "TriggerFont"
    Const dmRegBottomRowFont As String = "BottomRowFont"

    Const dmRegApplyTitleFormats As String = "ApplyTitleFormats"
    Const dmRegApplyCaseFormats As String = "ApplyCaseFormats"
    Const dmRegApplyTriggerFormats As String = "ApplyTriggerFormats"
    Const dmRegApplyBottomRowFormats As String = "ApplyBottomRowFormats"

    Const dmRegTitleTextColor As String = "TitleTextColor"
    Const dmRegTitleCellColor As String = "TitleCellColor"
    Const dmRegCaseTextColor As String = "CaseTextColor"
    Const dmRegCaseCellColor As String = "CaseCellColor"
    Const dmRegTriggerTextColor As String = "TriggerTextColor"
    Const dmRegTriggerCellColor As String = "TriggerCellColor"
    Const dmRegBottomRowTextColor As String = "BottomRowTextColor"
    Const dmRegBottomRowCellColor As String = "BottomRowCellColor"

    Public LineItemRange As Microsoft.Office.Interop.Excel.Range
    Public TriggerPosition As Microsoft.Office.Interop.Excel.Range
    Public CaseRanges As DMVBLibB.iCollection
    Public AnchorRange As Microsoft.Office.Interop.Excel.Range
    Public bCaseTextColorTouched As Boolean


    ''' <summary>
    ''' The window starts with no case, the table placed below the line item and a trigger inserted.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Cases = New System.Collections.ObjectModel.ObservableCollection(Of LookupTableCase)
        QAlstCases.ItemsSource = Cases
        QArbtnPlaceBelowLineItem.Value = True
        QArbtnInsertTrigger.Value = True
    End Sub

    ''' <summary>
    ''' The line item the driver windows hand over (LineItemRange) replaces Excel's selection that
    ''' the window put in its picker.
    ''' </summary>
    Private Sub OnLoaded() Handles Me.Loaded
        If LineItemRange IsNot Nothing Then QArefLineItem.Text = "'" & LineItemRange.Worksheet.Name & "'!" & LineItemRange.Address
    End Sub

    Private Sub QAbtnAddCase_Click() Handles QAbtnAddCase.Click
        Cases.Add(New LookupTableCase("Case " & (Cases.Count + 1), Cases.Count))
    End Sub

    Private Sub QAbtnGuess_Click() Handles QAbtnGuess.Click
        GuessLookupTableCases(Cases)
    End Sub

    ''' <summary>
    ''' OK takes the line item (the anchor), the cases' cells and the trigger cell; an inserted
    ''' trigger starts at case 1 with its label to its left. Placed below the line item, the table
    ''' gets rows of its own there (a row a case and the bottom row).
    ''' </summary>
    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        AnchorRange = RefEditRange(QArefLineItem, LineItemRange, vMultiPage:=QAmpgLookupTable, vPage:=0)
        If AnchorRange Is Nothing Then Exit Sub
        CaseRanges = GuessLookupTableCases(Cases)
        If CaseRanges Is Nothing Then
            QAmpgLookupTable.SelectedIndex = 1
            Exit Sub
        End If
        TriggerPosition = RefEditRange(QArefTrigger, vSingleCell:=True, vMultiPage:=QAmpgLookupTable, vPage:=0)
        If TriggerPosition Is Nothing Then Exit Sub
        If QArbtnInsertTrigger.Value Then
            TriggerPosition.Value = 1
            If TriggerPosition.Column > 1 Then TriggerPosition.Offset(0, -1).Value = QAtxtTrigger.Text
        End If
        If QArbtnPlaceBelowLineItem.Value Then
            AnchorRange.Offset(1, 0).Resize(CaseRanges.Count + 1).EntireRow.Insert()
            QArefPosition.Text = "'" & AnchorRange.Worksheet.Name & "'!" & AnchorRange.Cells(1, 1).Offset(1, 0).Address
        End If
        Dim OutputRange As Microsoft.Office.Interop.Excel.Range = QAwndLookupTable.QArefPosition.DMRangeValue

        ' The table is built only when the button sits inside a DMModalWindow; otherwise OK just
        ' activates the output sheet.
        If QAbtnOK.TryGetContainer(Of DMModalWindow)() IsNot Nothing Then
            AddLookupTable(OutputRange, CaseRanges.Count, CaseRanges.Collection(1), TriggerPosition, AnchorRange)
            ' Setting DialogResult on a modal window also closes it.
            QAbtnOK.GetContainer(Of System.Windows.Window).DialogResult = True
        Else
            OutputRange.Worksheet.Activate()
        End If
    End Sub

    ''' <summary>
    ''' The setting names are literals equal to the dmReg font constants; keep them the same or
    ''' saved fonts won't be found.
    ''' </summary>
    Sub SaveDialogState()
        ' Normally our ModalWindows handle registry saving so we are not using SaveDialogSetting.
        ' But when OK is not clicked, this method is not called.

        SaveSetting(SettingsKey, "TitleFont", TitleFont)
        SaveSetting(SettingsKey, "CaseFont", CaseFont)
        SaveSetting(SettingsKey, "TriggerFont", TriggerFont)
        SaveSetting(SettingsKey, "BottomRowFont", BottomRowFont)

    End Sub

    Sub Main()

    End Sub

    ''' <summary>
    ''' Deactivated fires whenever the window loses focus, not only when it closes, so the fonts are
    ''' saved each time focus moves away, such as into the workbook.
    ''' </summary>
    Private Sub UserForm_Deactivate() Handles Me.Deactivated
        SaveDialogState()
    End Sub


    ''' <summary>
    ''' A click can land on a child element inside a list item, so this walks up to the ListBoxItem
    ''' and selects it.
    ''' </summary>
    Private Sub OnQAlstCasesMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        Try
            Dim source = CType(e.OriginalSource, System.Windows.DependencyObject)
            If source Is Nothing Then Return

            ' Find our item in tree.
            Dim item = Utilities.ExtensionMethods.TLVisualTreeHelper.TryFindParent(Of System.Windows.Controls.ListBoxItem)(source)
            ' Clicks on empty list space have no ListBoxItem parent and are ignored.
            If item Is Nothing Then Return
            item.IsSelected = True


        Catch ex As Exception
            ' Errors are logged, not rethrown, so a failed click stays inside this handler.
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Public Overrides Function CreateExcelAppAbstraction() As ExcelApplication
        Return New ExcelApplication(mShared.HostApp)
    End Function

End Class
