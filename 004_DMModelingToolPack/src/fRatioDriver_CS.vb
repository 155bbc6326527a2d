' Collects a projected line item range, the base range it is a ratio of, an optional position, an
' optional multiplier and a decimal count, then hands them to AddRatioDriver. The constructor
' restores earlier choices from settings, and OK writes them back under the same names before
' building. The public fields are filled only in OK, and the lookup table window can follow on the
' returned ratios.
Imports BelreVo.Utilities.Office.Excel
Imports Microsoft.Office.Interop.Excel
Imports EvtaTra.Dialogs
Imports EvtaTra.UIControls
Partial Public Class fRatioDriver
    Inherits RefCellPickerWindow

    Private Const EPSILON As Double = 0.000000001

#Region "Public instantiation variables"
    ''' <summary>
    ''' Set in OK one by one, so an early exit there can leave the earlier fields already updated.
    ''' </summary>
    Public ProjStart As Microsoft.Office.Interop.Excel.Range
    Public DenProjStart As Microsoft.Office.Interop.Excel.Range
    Public Location As Microsoft.Office.Interop.Excel.Range
    ''' <summary>
    ''' This is 0 when the box is unticked; Val reads leading digits, so "2.5x" gives 2.5 and "abc"
    ''' gives 0.
    ''' </summary>
    Public FormulaMultiple As Double
#End Region

#Region "Private instantiation variables"
    Private ActiveWkb As Microsoft.Office.Interop.Excel.Workbook
    Private bTouchedCaption As Boolean
#Region "Registry constants"
    ''' <summary>
    ''' Each setting name is prefix plus suffix, e.g. "zzfRatioDriver_Decimals".
    ''' </summary>
    Private Const dmRegFormPrefix As String = "zzfRatioDriver_"
    Private Const dmRegCreateTable As String = "CreateTable"
    Private Const dmRegMultiply As String = "Multiply"
    Private Const dmRegMultiple As String = "Multiple"
    Private Const dmRegDecimals As String = "Decimals"
#End Region
#End Region

#Region "Window"
    ''' <summary>
    ''' The window shows the choices made last time (decimal places 0 to 4, 1 at first).
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' The items are added in order, so a list index equals its number of decimals.
        For lDecimals As Integer = 0 To 4
            QAcmbDecimalPlaces.Items.Add(lDecimals)
        Next
        QAcmbDecimalPlaces.ListIndex = CInt(GetSetting(SettingsKey, dmRegFormPrefix & dmRegDecimals, "1"))
        ' The Booleans saved in OK are stored as text, so they read back through CBool.
        QAchkboxLookupTable.Value = CBool(GetSetting(SettingsKey, dmRegFormPrefix & dmRegCreateTable, "False"))
        QAchkboxFormulaMultiple.Value = CBool(GetSetting(SettingsKey, dmRegFormPrefix & dmRegMultiply, "False"))
        QAtxtFormulaMultiple.Text = GetSetting(SettingsKey, dmRegFormPrefix & dmRegMultiple, "")
        ' The placement is not saved, so it starts below the line item each time.
        QArbtnPlaceBelowLineItem.Value = True
    End Sub

    ''' <summary>
    ''' OK adds the ratio driver of the projected line item over its base (the "percent of" range),
    ''' under the line item or at the chosen position, and keeps the choices; with "Create lookup
    ''' table" the lookup table window follows for the ratios.
    ''' </summary>
    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        ProjStart = RefEditRange(QArefProjRange)
        ' When a picker gives no range, OK returns without setting DialogResult and the window
        ' stays open.
        If ProjStart Is Nothing Then Exit Sub
        DenProjStart = RefEditRange(QArefPercentOf)
        If DenProjStart Is Nothing Then Exit Sub
        Location = If(QArbtnSelectLocation.Value, RefEditRange(QArefPosition), Nothing)
        ' A missing position only matters when the select-location option is on.
        If QArbtnSelectLocation.Value AndAlso Location Is Nothing Then Exit Sub
        FormulaMultiple = If(QAchkboxFormulaMultiple.Value, Val(QAtxtFormulaMultiple.Text), 0)
        ' The choices are saved before the build, so they are kept even if AddRatioDriver fails.
        SaveSetting(SettingsKey, dmRegFormPrefix & dmRegDecimals, QAcmbDecimalPlaces.ListIndex)
        SaveSetting(SettingsKey, dmRegFormPrefix & dmRegCreateTable, QAchkboxLookupTable.Value)
        SaveSetting(SettingsKey, dmRegFormPrefix & dmRegMultiply, QAchkboxFormulaMultiple.Value)
        SaveSetting(SettingsKey, dmRegFormPrefix & dmRegMultiple, QAtxtFormulaMultiple.Text)
        Dim ratios As Range = AddRatioDriver(ProjStart, DenProjStart, Location, FormulaMultiple, QAcmbDecimalPlaces.ListIndex, QAtxtCaption.Text)
        ' The lookup table window opens only after the ratio driver has been added.
        DialogResult = True
        If QAchkboxLookupTable.Value Then Call New fLookupTable With {.LineItemRange = ratios}.ShowDialog()
    End Sub
#End Region

#Region "Overridden methods"
    ''' <summary>
    ''' Gives the base picker window its Excel access through mShared.HostApp.
    ''' </summary>
    Public Overrides Function CreateExcelAppAbstraction() As ExcelApplication
        Return New ExcelApplication(mShared.HostApp)
    End Function
#End Region

End Class
