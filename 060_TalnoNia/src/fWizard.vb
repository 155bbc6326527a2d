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
    ''' These are the names under which choices are saved between runs. Renaming one leaves the
    ''' values stored by earlier runs unread.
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
    ''' Excel number-format code that pads the right edge by the width of ")", so positive values
    ''' line up with negatives shown in parentheses.
    ''' </summary>
    Private Const gParenNumFormatSpacer As String = "_)"

#End Region ' Private Constants

#Region "Public Variables"

    Public ValidateRange As XL.Range

#End Region ' Public Variables

#Region "Private Enumerations"

    ' Enum defining the different pages (Wizard dialogs) of the Wizard
    Private Enum dmValidationPage
        ''' <summary>
        ''' Each value matches the number of its panel, fm1 to fm7. The progress page (5) sits
        ''' between the rule pages and the error page, and spelling (Rule 5) has no page of its own.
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
        ' Handlers are attached here only, so each fires once per event; adding a Handles clause
        ' to any of them as well would make it run twice.
        AddHandler Me.Load, AddressOf fWizard_Load
        AddHandler Me.Activated, AddressOf fWizard_Activated
        AddHandler Me.FormClosing, AddressOf fWizard_FormClosing
        AddHandler QAcmbErrorMessage.TextChanged, AddressOf QAcmbErrorMessage_TextChanged
        AddHandler QAbtnWrapErrorCells.Click, AddressOf QAbtnWrapErrorCells_Click
        AddHandler QAchkboxWrapErrorCells.CheckStateChanged, AddressOf QAchkboxWrapErrorCells_CheckStateChanged
        AddHandler QAlstErrors.SelectedIndexChanged, AddressOf QAlstErrors_SelectedIndexChanged
        AddHandler QAcmbPopulateValues.SelectedIndexChanged, AddressOf QAcmbPopulateValues_SelectedIndexChanged
        AddHandler QAbtnBack.Click, AddressOf QAbtnBack_Click
        ' The form's AcceptButton is this button, so pressing Enter also runs this handler.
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
        ' The designer gives this button DialogResult.Cancel and makes it the form's CancelButton,
        ' so Esc also runs this handler, and a modal wizard closes after the handler returns.
        AddHandler QAbtnCancel.Click, AddressOf QAbtnCancel_Click
    End Sub

#End Region ' Constructor

End Class ' fWizard
