' Walks the user through choosing cleanup rules for the Excel range in ValidateRange, applies
' them, and then offers to wrap cells that show formula errors. Load fills the controls with
' factory values or with the values saved by the last run. Next and Back move between seven
' panels, and NextRulePage skips the option pages of rules that are not ticked. Leaving the last
' chosen option page calls ApplyRules. ApplyRules first stores the choices in the shared values
' that CapitalizeHeader, NegativesInParentheses and PlaceCurrencyInHeader read, then edits the
' cells. After every control change, DoEnabling recomputes which buttons are enabled.
#Region "Using Directives"

Imports BrataRex.ApplicationControls
Imports DMLinkLib_NET
Imports EvtaTra
Imports EvtaTra.Utilities
Imports DMVBLibB_NET
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports XL = Microsoft.Office.Interop.Excel
Imports BelreVo.Core.Interop
#End Region ' Using Directives

''' <remarks>
''' fWizard Interface
''' </remarks>
Friend Class fWizard

#Region "Private Constants"

    ' Constants for the instance of Registry
    Private Const dmRegFormPrefix As String = "zzfWizard_"
    ''' <summary>
    ''' Each key below is stored under dmRegFormPrefix plus the name, so the key read back is, for
    ''' example, "zzfWizard_CapitalizeHeaders".
    ''' </summary>
    Private Const dmRegCapitalizeHeaders As String = "CapitalizeHeaders"
    Private Const dmRegPlaceNumberFormats As String = "PlaceNumberFormats"
    Private Const dmRegReformatNegatives As String = "ReformatNegatives"
    Private Const dmRegWarnAboutErrors As String = "WarnAboutErrors"
    Private Const dmRegCheckSpelling As String = "CheckSpelling"
    Private Const dmRegPopulateOptions As String = "PopulateOptions"
    Private Const dmRegCompanyExceptions As String = "CompanyExceptions"
    Private Const dmRegPrepositionExceptions As String = "PrepositionExceptions"
    Private Const dmRegNumberFormatsBefore As String = "NumberFormatsBefore"
    Private Const dmRegNumberFormatsAfter As String = "NumberFormatsAfter"
    Private Const dmRegWrapErrorCells As String = "WrapErrorCells"
    Private Const dmRegErrorMessages As String = "ErrorMessages"
    Private Const gDelim As String = "|" ' Delimiter used between items when persisting to user registry
    ''' <summary>
    ''' Appended to the positive section of a reformatted number format, so that positive numbers
    ''' leave room for the closing parenthesis that negative numbers show.
    ''' </summary>
    Private Const gParenNumFormatSpacer As String = "_)"

#End Region ' Private Constants

#Region "Public Variables"

    ''' <summary>
    ''' Range that ApplyRules walks cell by cell; error-cell addresses are resolved against its
    ''' worksheet. When it is Nothing, ApplyRules stores the choices and edits no cells.
    ''' </summary>
    Public ValidateRange As XL.Range

#End Region ' Public Variables

#Region "Private Enumerations"

    ' Enum defining the different pages (Wizard dialogs) of the Wizard
    Private Enum dmValidationPage
        ''' <summary>
        ''' ShowPage relies on each value equalling its panel's number (fm1 to fm7). NextRulePage
        ''' relies on pages 2 to 4 equalling rule number plus one.
        ''' </summary>
        dmValidationOptions = 1 ' The first page of validation options
        dmCapitalizationExceptions = 2 ' Capitalizations Exceptions options
        dmNumberFormats = 3 ' Number Formatting option
        dmReformatNegatives = 4 ' Negative Number Reformatting
        dmProgressBar = 5 ' Progress Bar
        dmErrorCells = 6 ' Error Cell options
        dmFinish = 7 ' Interface displayed upon Finish
    End Enum

#End Region ' Private Enumerations

#Region "Private Variables"

    ' Tracks which Dialog (page) was visible last 
    Private Page As dmValidationPage

#End Region ' Private Variables

#Region "Constructor"

    ''' <summary>
    ''' Creates the wizard form and wires up its event handlers
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Handlers are attached here rather than with Handles clauses, so every control event
        ' below is live from construction, including events raised while Load sets SelectedIndex.
        AddHandler Me.Load, AddressOf fWizard_Load
        AddHandler Me.Activated, AddressOf fWizard_Activated
        AddHandler Me.FormClosing, AddressOf fWizard_FormClosing
        AddHandler QAcmbErrorMessage.TextChanged, AddressOf QAcmbErrorMessage_TextChanged
        AddHandler QAbtnWrapErrorCells.Click, AddressOf QAbtnWrapErrorCells_Click
        AddHandler QAchkboxWrapErrorCells.CheckStateChanged, AddressOf QAchkboxWrapErrorCells_CheckStateChanged
        AddHandler QAlstErrors.SelectedIndexChanged, AddressOf QAlstErrors_SelectedIndexChanged
        AddHandler QAcmbPopulateValues.SelectedIndexChanged, AddressOf QAcmbPopulateValues_SelectedIndexChanged
        AddHandler QAbtnBack.Click, AddressOf QAbtnBack_Click
        AddHandler QAbtnNext.Click, AddressOf QAbtnNext_Click
        AddHandler QAlstOptions.SelectedIndexChanged, AddressOf QAlstOptions_SelectedIndexChanged
        AddHandler QAbtnRemoveNumberFormatAfter.Click, AddressOf QAbtnRemoveNumberFormatAfter_Click
        AddHandler QAlstNumberFormatsAfter.SelectedIndexChanged, AddressOf QAlstNumberFormatsAfter_SelectedIndexChanged
        AddHandler QAtxtAddNumberFormatAfter.TextChanged, AddressOf QAtxtAddNumberFormatAfter_TextChanged
        AddHandler QAtxtAddNumberFormatAfter.Enter, AddressOf QAtxtAddNumberFormatAfter_Enter
        AddHandler QAbtnAddNumberFormatAfter.Click, AddressOf QAbtnAddNumberFormatAfter_Click
        AddHandler QAbtnAddNumberFormatBefore.Click, AddressOf QAbtnAddNumberFormatBefore_Click
        AddHandler QAtxtAddNumberFormatBefore.TextChanged, AddressOf QAtxtAddNumberFormatBefore_TextChanged
        AddHandler QAtxtAddNumberFormatBefore.Enter, AddressOf QAtxtAddNumberFormatBefore_Enter
        AddHandler QAlstNumberFormatsBefore.SelectedIndexChanged, AddressOf QAlstNumberFormatsBefore_SelectedIndexChanged
        AddHandler QAbtnRemoveNumberFormatBefore.Click, AddressOf QAbtnRemoveNumberFormatBefore_Click
        AddHandler QAbtnRemovePreposition.Click, AddressOf QAbtnRemovePreposition_Click
        AddHandler QAlstPrepositions.SelectedIndexChanged, AddressOf QAlstPrepositions_SelectedIndexChanged
        AddHandler QAbtnRemoveCompany.Click, AddressOf QAbtnRemoveCompany_Click
        AddHandler QAlstCompanies.SelectedIndexChanged, AddressOf QAlstCompanies_SelectedIndexChanged
        AddHandler QAtxtAddPreposition.TextChanged, AddressOf QAtxtAddPreposition_TextChanged
        AddHandler QAtxtAddPreposition.Enter, AddressOf QAtxtAddPreposition_Enter
        AddHandler QAbtnAddPreposition.Click, AddressOf QAbtnAddPreposition_Click
        AddHandler QAtxtAddCompany.TextChanged, AddressOf QAtxtAddCompany_TextChanged
        AddHandler QAtxtAddCompany.Enter, AddressOf QAtxtAddCompany_Enter
        AddHandler QAbtnAddCompany.Click, AddressOf QAbtnAddCompany_Click
        AddHandler QAbtnCancel.Click, AddressOf QAbtnCancel_Click
    End Sub

#End Region ' Constructor


#Region "Pages"

    ''' <summary>
    ''' Shows one page (panel fm1 to fm7) and hides the others; Back is there from the second
    ''' page on, and Next reads Finish on the last.
    ''' </summary>
    Private Sub ShowPage(ByVal vPage As dmValidationPage)
        ' Page must be set before DoEnabling runs, because the Next button's state depends on it.
        Page = vPage
        Dim vPanels() As System.Windows.Forms.Panel = {fm1, fm2, fm3, fm4, fm5, fm6, fm7}
        For i As Integer = 0 To vPanels.Length - 1
            ' The panel at array index i is page i + 1, so exactly one panel is visible for a page
            ' from 1 to 7.
            vPanels(i).Visible = (i + 1 = vPage)
        Next
        ' Back stays off on the first page and on the progress page, which is only shown while
        ' ApplyRules is running.
        QAbtnBack.Enabled = (vPage > dmValidationPage.dmValidationOptions AndAlso vPage <> dmValidationPage.dmProgressBar)
        QAbtnNext.Text = If(vPage = dmValidationPage.dmFinish, "Finish", "Next -->")
        DoEnabling()
    End Sub

    ''' <summary>
    ''' Whether rule vRule (1 to 5) is ticked on the first page.
    ''' </summary>
    Private Function RuleChosen(ByVal vRule As Integer) As Boolean
        ' The rules are the first five items of QAlstOptions, so rule 1 is item index 0.
        Return QAlstOptions.GetItemChecked(vRule - 1)
    End Function

    ''' <summary>
    ''' The rule pages 2 to 4 belong to rules 1 to 3 and are shown only for chosen rules.
    ''' </summary>
    Private Function NextRulePage(ByVal vFrom As dmValidationPage, ByVal vStep As Integer) As dmValidationPage
        ' Walks from vFrom in direction vStep through pages 2 to 4 and returns the first page
        ' whose rule (page minus one) is ticked. If none is ticked, it returns the page just past
        ' the range: 5 (progress) going forward, or 1 (options) going back. Example: with only
        ' rule 3 ticked, NextRulePage(1, 1) checks page 2 (rule 1, off), then page 3 (rule 2,
        ' off), then returns page 4.
        Dim vPage As Integer = vFrom + vStep
        While vPage >= dmValidationPage.dmCapitalizationExceptions AndAlso vPage <= dmValidationPage.dmReformatNegatives
            If RuleChosen(vPage - 1) Then Return CType(vPage, dmValidationPage)
            vPage += vStep
        End While
        Return CType(vPage, dmValidationPage)
    End Function

    Private Sub DoEnabling()
        ' On the options page at least one rule must be ticked before Next is allowed; on every
        ' other page Next stays enabled.
        QAbtnNext.Enabled = (Page <> dmValidationPage.dmValidationOptions OrElse QAlstOptions.CheckedItems.Count > 0)
        QAbtnAddCompany.Enabled = (QAtxtAddCompany.Text.Trim <> "")
        QAbtnAddPreposition.Enabled = (QAtxtAddPreposition.Text.Trim <> "")
        QAbtnAddNumberFormatBefore.Enabled = (QAtxtAddNumberFormatBefore.Text.Trim <> "")
        QAbtnAddNumberFormatAfter.Enabled = (QAtxtAddNumberFormatAfter.Text.Trim <> "")
        QAbtnRemoveCompany.Enabled = (QAlstCompanies.SelectedIndex >= 0)
        QAbtnRemovePreposition.Enabled = (QAlstPrepositions.SelectedIndex >= 0)
        QAbtnRemoveNumberFormatBefore.Enabled = (QAlstNumberFormatsBefore.SelectedIndex >= 0)
        QAbtnRemoveNumberFormatAfter.Enabled = (QAlstNumberFormatsAfter.SelectedIndex >= 0)
        QAcmbErrorMessage.Enabled = QAchkboxWrapErrorCells.Checked
        ' Wrapping needs the option ticked, a non-empty message and at least one ticked error
        ' cell.
        QAbtnWrapErrorCells.Enabled = QAchkboxWrapErrorCells.Checked AndAlso QAcmbErrorMessage.Text <> "" AndAlso QAlstErrors.CheckedItems.Count > 0
    End Sub

#End Region ' Pages

#Region "Settings"

    ''' <summary>
    ''' Fills the wizard with the factory values, or with those saved by the last run.
    ''' </summary>
    Private Sub PopulateValues(ByVal vLastRun As Boolean)
        ' vDefaults lines up with vNames by index, and both line up with the first five items of
        ' QAlstOptions. Saved values must be strings that CBool accepts, such as "True" or
        ' "False".
        Dim vDefaults() As String = {"True", "False", "True", "True", "False"}
        Dim vNames() As String = {dmRegCapitalizeHeaders, dmRegPlaceNumberFormats, dmRegReformatNegatives, dmRegWarnAboutErrors, dmRegCheckSpelling}
        For i As Integer = 0 To vNames.Length - 1
            QAlstOptions.SetItemChecked(i, CBool(If(vLastRun, ReadSetting(vNames(i), vDefaults(i)), vDefaults(i))))
        Next
        FillList(QAlstPrepositions, If(vLastRun, ReadSetting(dmRegPrepositionExceptions, DefPrepositions), DefPrepositions))
        ' With "last run" chosen, a missing registry value falls back to the same factory value
        ' used otherwise, so the company list and the after-number formats start empty either way.
        FillList(QAlstCompanies, If(vLastRun, ReadSetting(dmRegCompanyExceptions, ""), ""))
        FillList(QAlstNumberFormatsBefore, If(vLastRun, ReadSetting(dmRegNumberFormatsBefore, DefNumberFormatsBefore), DefNumberFormatsBefore))
        FillList(QAlstNumberFormatsAfter, If(vLastRun, ReadSetting(dmRegNumberFormatsAfter, ""), ""))
        QAchkboxWrapErrorCells.Checked = CBool(If(vLastRun, ReadSetting(dmRegWrapErrorCells, "False"), "False"))
        QAcmbErrorMessage.Items.Clear()
        ' Items are split on gDelim and empty pieces are dropped, so an empty saved string gives
        ' an empty combo rather than one blank entry.
        For Each vMsg In Split(If(vLastRun, ReadSetting(dmRegErrorMessages, DefErrorMessages), DefErrorMessages), gDelim)
            If vMsg <> "" Then QAcmbErrorMessage.Items.Add(vMsg)
        Next
        ' Selecting the first message gives the combo text, which DoEnabling needs before it
        ' enables wrapping.
        If QAcmbErrorMessage.Items.Count > 0 Then QAcmbErrorMessage.SelectedIndex = 0
        DoEnabling()
    End Sub

    Private Const DefPrepositions As String = "a|an|and|as|at|by|for|from|in|of|on|or|the|to|with"
    Private Const DefNumberFormatsBefore As String = "$|€|£|¥"
    Private Const DefErrorMessages As String = "n/a|Error"

    ''' <summary>
    ''' Uses the Visual Basic GetSetting store, with the application and section names taken from
    ''' mConst; vDefault is returned when the key is absent.
    ''' </summary>
    Private Function ReadSetting(ByVal vName As String, ByVal vDefault As String) As String
        Return GetSetting(mConst.dmCompany, mConst.DMProductName, dmRegFormPrefix & vName, vDefault)
    End Function

    Private Shared Sub FillList(ByVal vList As System.Windows.Forms.ListBox, ByVal vItems As String)
        vList.Items.Clear()
        ' Same splitting as the error messages: "a|an|and" gives three items, and empty pieces are
        ' skipped.
        For Each vItem In Split(vItems, gDelim)
            If vItem <> "" Then vList.Items.Add(vItem)
        Next
    End Sub

    Private Shared Function ListItems(ByVal vList As System.Windows.Forms.ListBox) As String()
        ' Returns the list's items in display order as strings, ready for Join when saving and for
        ' the shared arrays.
        Return vList.Items.Cast(Of Object).Select(Function(o) CStr(o)).ToArray()
    End Function

    ''' <summary>
    ''' Hands the choices to the add-in (mDOM) and saves them for the next run.
    ''' </summary>
    Private Sub StoreChoices()
        ' These shared values must be set before ApplyRules walks the cells, because the rule
        ' functions read them rather than the controls.
        CapitalizeHeaders = RuleChosen(1)
        PlaceNumberFormats = RuleChosen(2)
        ReformatNegatives = RuleChosen(3)
        WarnAboutErrors = RuleChosen(4)
        CheckSpelling = RuleChosen(5)
        Prepositions = ListItems(QAlstPrepositions)
        Companies = ListItems(QAlstCompanies)
        NumberFormatsBefore = ListItems(QAlstNumberFormatsBefore)
        NumberFormatsAfter = ListItems(QAlstNumberFormatsAfter)
        WrapErrorCells = QAchkboxWrapErrorCells.Checked
        ErrorMessages = QAcmbErrorMessage.Items.Cast(Of Object).Select(Function(o) CStr(o)).ToArray()

        ' Each value is written under the same key that ReadSetting reads. Lists are joined with
        ' gDelim, so FillList splits them back into the same items.
        Dim vSave = Sub(vName As String, vValue As String) SaveSetting(mConst.dmCompany, mConst.DMProductName, dmRegFormPrefix & vName, vValue)
        vSave(dmRegCapitalizeHeaders, CStr(CapitalizeHeaders))
        vSave(dmRegPlaceNumberFormats, CStr(PlaceNumberFormats))
        vSave(dmRegReformatNegatives, CStr(ReformatNegatives))
        vSave(dmRegWarnAboutErrors, CStr(WarnAboutErrors))
        vSave(dmRegCheckSpelling, CStr(CheckSpelling))
        vSave(dmRegPrepositionExceptions, Join(Prepositions, gDelim))
        vSave(dmRegCompanyExceptions, Join(Companies, gDelim))
        vSave(dmRegNumberFormatsBefore, Join(NumberFormatsBefore, gDelim))
        vSave(dmRegNumberFormatsAfter, Join(NumberFormatsAfter, gDelim))
        vSave(dmRegWrapErrorCells, CStr(WrapErrorCells))
        vSave(dmRegErrorMessages, Join(ErrorMessages, gDelim))
        ' Saves the combo index so that Load restores the choice between factory values (0) and
        ' last-run values (1).
        vSave(dmRegPopulateOptions, CStr(QAcmbPopulateValues.SelectedIndex))
    End Sub

#End Region ' Settings

#Region "Rules"

    ''' <summary>
    ''' Applies the chosen rules to ValidateRange; the cells with formula errors are listed on the
    ''' error page.
    ''' </summary>
    Private Sub ApplyRules()
        ' Choices are stored and saved even when ValidateRange is Nothing and no cell is changed.
        StoreChoices()
        ' The error list is rebuilt on each run, so going Back and Next again does not list a cell
        ' twice.
        QAlstErrors.Items.Clear()
        If ValidateRange Is Nothing Then Exit Sub
        Dim vRowCount As Integer = ValidateRange.Rows.Count
        Dim vColCount As Integer = ValidateRange.Columns.Count
        ' Cells are addressed 1-based relative to ValidateRange. The If/ElseIf chain applies at
        ' most one rule per cell, with the error check first, so a cell showing an error is listed
        ' and never capitalized or reformatted.
        For r As Integer = 1 To vRowCount
            For c As Integer = 1 To vColCount
                Dim vCell As XL.Range = ValidateRange.Cells(r, c)
                Dim vValue = vCell.Value
                If WarnAboutErrors AndAlso HostApp.WorksheetFunction.IsError(vValue) Then
                    QAlstErrors.Items.Add(vCell.Address(False, False))
                ElseIf CapitalizeHeaders AndAlso (r = 1 OrElse c = 1) AndAlso TypeOf vValue Is String AndAlso Not vCell.HasFormula Then
                    vCell.Value = CapitalizeHeader(CStr(vValue))
                ElseIf ReformatNegatives AndAlso IsNumeric(vValue) AndAlso Not TypeOf vValue Is String Then
                    vCell.NumberFormat = NegativesInParentheses(CStr(vCell.NumberFormat))
                End If
            Next
            ' Runs once per row, after its cells are handled; a single-column range has no number
            ' cells beside a header.
            If PlaceNumberFormats AndAlso vColCount > 1 Then PlaceCurrencyInHeader(ValidateRange.Rows(r))
        Next
        ' Spell checking runs once for the whole range, after every cell edit.
        If CheckSpelling Then ValidateRange.CheckSpelling()
    End Sub

    ''' <summary>
    ''' Capitalizes each word; a preposition other than the first word stays lower case, and a
    ''' company name keeps the case it was entered with.
    ''' </summary>
    Public Shared Function CapitalizeHeader(ByVal vText As String) As String
        ' Splitting on single spaces keeps empty pieces for repeated spaces, and these are
        ' rejoined unchanged, so the original spacing survives.
        Dim vWords() As String = vText.Split(" "c)
        For i As Integer = 0 To vWords.Length - 1
            Dim vWord As String = vWords(i)
            If vWord = "" Then Continue For
            ' A company match ignores case but writes back the spelling from the list. Example:
            ' with Companies {"ACME"} and Prepositions containing "of", "sales OF acme" becomes
            ' "Sales of ACME".
            Dim vCompany = If(Companies, New String() {}).Cast(Of Object).FirstOrDefault(Function(o) String.Equals(CStr(o), vWord, StringComparison.OrdinalIgnoreCase))
            If vCompany IsNot Nothing Then
                vWords(i) = CStr(vCompany)
            ElseIf i > 0 AndAlso If(Prepositions, New String() {}).Cast(Of Object).Any(Function(o) String.Equals(CStr(o), vWord, StringComparison.OrdinalIgnoreCase)) Then
                vWords(i) = vWord.ToLower()
            Else
                vWords(i) = Char.ToUpper(vWord(0)) & vWord.Substring(1).ToLower()
            End If
        Next
        Return String.Join(" ", vWords)
    End Function

    ''' <summary>
    ''' A one-part number format gets a part for negatives in parentheses; percentages and formats
    ''' that already say how negatives look stay as they are.
    ''' </summary>
    Public Shared Function NegativesInParentheses(ByVal vFormat As String) As String
        ' A ";" means the format already has sections for negatives, and a percent format is
        ' skipped by design; both are returned unchanged.
        If vFormat.Contains(";") OrElse vFormat.Contains("%") Then Return vFormat
        ' An empty or General format has no digit pattern to repeat, so "#,##0" is used instead.
        If vFormat = "" OrElse vFormat = "General" Then vFormat = "#,##0"
        ' Example: "0.00" becomes "0.00_);(0.00)", and "General" becomes "#,##0_);(#,##0)".
        Return vFormat & gParenNumFormatSpacer & ";(" & vFormat & ")"
    End Function

    ''' <summary>
    ''' When the numbers of a row show a currency, the row header names it once, e.g. "Sales ($)".
    ''' </summary>
    Private Shared Sub PlaceCurrencyInHeader(ByVal vRow As XL.Range)
        Dim vHeader As XL.Range = vRow.Cells(1, 1)
        ' Rows whose first cell is not text have no header to extend.
        If Not TypeOf vHeader.Value Is String Then Exit Sub
        For c As Integer = 2 To vRow.Columns.Count
            Dim vFormat As String = CStr(vRow.Cells(1, c).NumberFormat)
            ' Checks columns left to right and, within each column, the symbols in list order. The
            ' first format that contains a symbol decides, and Exit Sub stops the scan, so at most
            ' one symbol is added per row.
            For Each vCurrency In If(NumberFormatsBefore, New String() {})
                If vFormat.Contains(CStr(vCurrency)) Then
                    ' The "(symbol)" check keeps repeated runs from appending it twice. Example:
                    ' "Sales" with "$#,##0" in column 2 becomes "Sales ($)", and a second run
                    ' leaves it as is.
                    If Not CStr(vHeader.Value).Contains("(" & vCurrency & ")") Then vHeader.Value = vHeader.Value & " (" & vCurrency & ")"
                    Exit Sub
                End If
            Next
        Next
    End Sub

#End Region ' Rules

#Region "Event Handlers"

    Private Sub fWizard_Load(sender As Object, e As EventArgs)
        ' Val turns a missing or non-numeric saved value into 0, which selects the factory values.
        QAcmbPopulateValues.SelectedIndex = CInt(Val(ReadSetting(dmRegPopulateOptions, "0")))
        ' This explicit call fills the wizard even when setting SelectedIndex leaves the index
        ' unchanged and so raises no SelectedIndexChanged.
        PopulateValues(QAcmbPopulateValues.SelectedIndex = 1)
        ShowPage(dmValidationPage.dmValidationOptions)
    End Sub

    Private Sub fWizard_Activated(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    ''' <summary>
    ''' Closing before the last page counts as cancelling.
    ''' </summary>
    Private Sub fWizard_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)
        ' Finish sets bCancel to False and then calls Close, which lands here with Page at
        ' dmFinish. Any other way of closing leaves bCancel True.
        If Page <> dmValidationPage.dmFinish Then bCancel = True
    End Sub

    Private Sub QAcmbErrorMessage_TextChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    ''' <summary>
    ''' Wraps each ticked error cell's formula so that it shows the message instead of the error;
    ''' wrapped cells leave the list.
    ''' </summary>
    Private Sub QAbtnWrapErrorCells_Click(sender As Object, e As EventArgs)
        ' Double quotes are doubled, so the message can sit inside an Excel string literal.
        Dim vMsg As String = QAcmbErrorMessage.Text.Replace("""", """""")
        ' The ticked items are copied to a list first, because removing items from QAlstErrors
        ' inside the loop changes CheckedItems.
        For Each vAddr In QAlstErrors.CheckedItems.Cast(Of Object).ToList()
            Dim vCell As XL.Range = ValidateRange.Worksheet.Range(CStr(vAddr))
            Dim vFormula As String = CStr(vCell.Formula)
            If vFormula.StartsWith("=") Then vFormula = vFormula.Substring(1)
            ' Example: formula "=A1/B1" with message "n/a" becomes
            ' "=IF(ISERROR(A1/B1),"n/a",A1/B1)".
            vCell.Formula = "=IF(ISERROR(" & vFormula & "),""" & vMsg & """," & vFormula & ")"
            QAlstErrors.Items.Remove(vAddr)
        Next
        ' A message typed by the user joins the combo, so it can be picked again in this session,
        ' and StoreChoices saves it when the rules next run.
        If Not QAcmbErrorMessage.Items.Contains(QAcmbErrorMessage.Text) Then QAcmbErrorMessage.Items.Add(QAcmbErrorMessage.Text)
        DoEnabling()
    End Sub

    Private Sub QAchkboxWrapErrorCells_CheckStateChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    ''' <summary>
    ''' Selects the highlighted error cell in Excel, so the user sees it.
    ''' </summary>
    Private Sub QAlstErrors_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Addresses were stored without "$" signs and relative to the sheet, so they are resolved
        ' on ValidateRange's worksheet.
        If QAlstErrors.SelectedIndex >= 0 Then ValidateRange.Worksheet.Range(CStr(QAlstErrors.SelectedItem)).Select()
        DoEnabling()
    End Sub

    Private Sub QAcmbPopulateValues_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Switching between factory and last-run values reloads every control and discards unsaved
        ' edits.
        PopulateValues(QAcmbPopulateValues.SelectedIndex = 1)
    End Sub

    Private Sub QAbtnBack_Click(sender As Object, e As EventArgs)
        ' From the error or finish page, Back skips the progress and error pages and returns to
        ' the last chosen rule page, or to the options page if no page rule is ticked. Example:
        ' with rules 1 and 3 ticked, Back goes to page 4, then page 2, then page 1.
        If Page = dmValidationPage.dmFinish OrElse Page = dmValidationPage.dmErrorCells Then
            ShowPage(NextRulePage(dmValidationPage.dmProgressBar, -1))
        Else
            ShowPage(NextRulePage(Page, -1))
        End If
    End Sub

    ''' <summary>
    ''' After the last chosen rule page the rules run; the error page follows when errors were
    ''' found, then the last page, whose Finish closes the wizard.
    ''' </summary>
    Private Sub QAbtnNext_Click(sender As Object, e As EventArgs)
        Select Case Page
            Case dmValidationPage.dmFinish
                bCancel = False
                DialogResult = System.Windows.Forms.DialogResult.OK
                Close()
            Case dmValidationPage.dmErrorCells
                ShowPage(dmValidationPage.dmFinish)
            Case Else
                ' From pages 1 to 4, Next goes to the next chosen rule page. Only when none is
                ' left are the rules applied. Example: with only rules 4 and 5 ticked, Next on
                ' page 1 runs the rules at once.
                Dim vNext = NextRulePage(Page, 1)
                If vNext <> dmValidationPage.dmProgressBar Then
                    ShowPage(vNext)
                    Exit Sub
                End If
                ' The progress panel is shown before ApplyRules, which runs on this thread.
                ' Afterwards the error page appears only when cells were listed.
                ShowPage(dmValidationPage.dmProgressBar)
                ApplyRules()
                ShowPage(If(QAlstErrors.Items.Count > 0, dmValidationPage.dmErrorCells, dmValidationPage.dmFinish))
        End Select
    End Sub

    Private Sub QAlstOptions_SelectedIndexChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    ''' <summary>
    ''' The Add and Remove buttons of the four lists: Add takes the text box's entry once.
    ''' </summary>
    Private Sub AddToList(ByVal vText As System.Windows.Forms.TextBox, ByVal vList As System.Windows.Forms.ListBox)
        Dim vItem As String = vText.Text.Trim
        ' Items.Contains compares exactly, so an entry that differs only in case is added as a new
        ' item. The text box is cleared even when nothing is added.
        If vItem <> "" AndAlso Not vList.Items.Contains(vItem) Then vList.Items.Add(vItem)
        vText.Text = ""
        ' Hands the Enter key back to Next, which each text box's Enter handler had redirected to
        ' its own Add button.
        AcceptButton = QAbtnNext
        DoEnabling()
    End Sub

    Private Sub RemoveFromList(ByVal vList As System.Windows.Forms.ListBox)
        ' Does nothing when no item is selected; DoEnabling then disables the Remove buttons of
        ' lists that have no selection.
        If vList.SelectedIndex >= 0 Then vList.Items.RemoveAt(vList.SelectedIndex)
        DoEnabling()
    End Sub

    Private Sub QAbtnRemoveNumberFormatAfter_Click(sender As Object, e As EventArgs)
        RemoveFromList(QAlstNumberFormatsAfter)
    End Sub

    Private Sub QAlstNumberFormatsAfter_SelectedIndexChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    Private Sub QAtxtAddNumberFormatAfter_TextChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    ''' <summary>
    ''' While a text box has the focus, Enter adds its entry rather than going to the next page.
    ''' </summary>
    Private Sub QAtxtAddNumberFormatAfter_Enter(sender As Object, e As EventArgs)
        AcceptButton = QAbtnAddNumberFormatAfter
    End Sub

    Private Sub QAbtnAddNumberFormatAfter_Click(sender As Object, e As EventArgs)
        AddToList(QAtxtAddNumberFormatAfter, QAlstNumberFormatsAfter)
    End Sub

    Private Sub QAbtnAddNumberFormatBefore_Click(sender As Object, e As EventArgs)
        AddToList(QAtxtAddNumberFormatBefore, QAlstNumberFormatsBefore)
    End Sub

    Private Sub QAtxtAddNumberFormatBefore_TextChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    Private Sub QAtxtAddNumberFormatBefore_Enter(sender As Object, e As EventArgs)
        ' As with the after-number box, Enter in this box adds its entry until AddToList restores
        ' Next as the accept button.
        AcceptButton = QAbtnAddNumberFormatBefore
    End Sub

    Private Sub QAlstNumberFormatsBefore_SelectedIndexChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    Private Sub QAbtnRemoveNumberFormatBefore_Click(sender As Object, e As EventArgs)
        RemoveFromList(QAlstNumberFormatsBefore)
    End Sub

    Private Sub QAbtnRemovePreposition_Click(sender As Object, e As EventArgs)
        RemoveFromList(QAlstPrepositions)
    End Sub

    Private Sub QAlstPrepositions_SelectedIndexChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    Private Sub QAbtnRemoveCompany_Click(sender As Object, e As EventArgs)
        RemoveFromList(QAlstCompanies)
    End Sub

    Private Sub QAlstCompanies_SelectedIndexChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    Private Sub QAtxtAddPreposition_TextChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    Private Sub QAtxtAddPreposition_Enter(sender As Object, e As EventArgs)
        AcceptButton = QAbtnAddPreposition
    End Sub

    Private Sub QAbtnAddPreposition_Click(sender As Object, e As EventArgs)
        AddToList(QAtxtAddPreposition, QAlstPrepositions)
    End Sub

    Private Sub QAtxtAddCompany_TextChanged(sender As Object, e As EventArgs)
        DoEnabling()
    End Sub

    Private Sub QAtxtAddCompany_Enter(sender As Object, e As EventArgs)
        AcceptButton = QAbtnAddCompany
    End Sub

    Private Sub QAbtnAddCompany_Click(sender As Object, e As EventArgs)
        AddToList(QAtxtAddCompany, QAlstCompanies)
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As EventArgs)
        ' Only sets the flag that FormClosing also sets when the wizard closes before the finish
        ' page.
        bCancel = True
    End Sub

#End Region ' Event Handlers

End Class ' fWizard
