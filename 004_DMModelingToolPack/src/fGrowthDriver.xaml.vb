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
    ''' Each call wraps HostApp in a new ExcelApplication; nothing here caches it, so callers get a
    ''' separate wrapper every time.
    ''' </summary>
    Public Overrides Function CreateExcelAppAbstraction() As ExcelApplication

        Return New ExcelApplication(HostApp)

    End Function

End Class
