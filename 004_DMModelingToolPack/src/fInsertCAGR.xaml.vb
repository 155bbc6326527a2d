Imports Microsoft.Office.Interop
Imports BelreVo.Utilities.Office.Excel
Imports EvtaTra.UIControls
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.CoreInterop


Public Class fInsertCAGR

    Inherits RefCellPickerWindow
    ''' <summary>
    ''' ReadOnly, so only this class's constructor or initializer may assign it.
    ''' </summary>
    Private ReadOnly _enterHere As Excel.Range
    Private fStart As Excel.Range
    Private fEnd As Excel.Range
    Private Entered As Boolean

    ''' <summary>
    ''' Each call wraps HostApp in a new object.
    ''' </summary>
    Public Overrides Function CreateExcelAppAbstraction() As ExcelApplication

        Return New ExcelApplication(HostApp)

    End Function

End Class
