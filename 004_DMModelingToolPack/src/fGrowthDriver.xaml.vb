Imports Microsoft.Office.Interop
Imports BelreVo.Utilities.Office.Excel
Imports EvtaTra.UIControls
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.CoreInterop



Public Class fGrowthDriver

    Inherits RefCellPickerWindow

    Private _projStart As Excel.Range


    Const _
        dmRegFormPrefix      = "zzfGrowthDriver_",
        dmRegCreateTable     = "CreateTable",
        dmRegDecimals        = "Decimals"

    ''' <summary>
    ''' The window shows the choices made last time (decimal places 0 to 4, 1 at first).
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        For lDecimals As Integer = 0 To 4
            QAcmbDecimalPlaces.Items.Add(lDecimals)
        Next
        QAcmbDecimalPlaces.ListIndex = CInt(GetSetting(SettingsKey, dmRegFormPrefix & dmRegDecimals, "1"))
        QAchkboxLookupTable.Value = CBool(GetSetting(SettingsKey, dmRegFormPrefix & dmRegCreateTable, "False"))
    End Sub

    ''' <summary>
    ''' OK adds the growth driver to the projected range and keeps the choices; with "Create lookup
    ''' table" the lookup table window follows for the growth rates.
    ''' </summary>
    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        _projStart = RefEditRange(QArefProjRange)
        If _projStart Is Nothing Then Exit Sub
        SaveSetting(SettingsKey, dmRegFormPrefix & dmRegDecimals, QAcmbDecimalPlaces.ListIndex)
        SaveSetting(SettingsKey, dmRegFormPrefix & dmRegCreateTable, QAchkboxLookupTable.Value)
        Dim rates As Excel.Range = AddGrowthDriver(_projStart, QAcmbDecimalPlaces.ListIndex)
        DialogResult = True
        If QAchkboxLookupTable.Value Then Call New fLookupTable With {.LineItemRange = rates}.ShowDialog()
    End Sub

    ''' <summary>
    ''' Each call wraps HostApp in a new ExcelApplication; nothing here caches it, so callers get a
    ''' separate wrapper every time.
    ''' </summary>
    Public Overrides Function CreateExcelAppAbstraction() As ExcelApplication

        Return New ExcelApplication(HostApp)

    End Function

End Class
