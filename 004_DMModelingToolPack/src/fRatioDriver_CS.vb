Imports BelreVo.Utilities.Office.Excel
Imports Microsoft.Office.Interop.Excel
Imports EvtaTra.Dialogs
Imports EvtaTra.UIControls
Partial Public Class fRatioDriver
    Inherits RefCellPickerWindow

    Private Const EPSILON As Double = 0.000000001

#Region "Public instantiation variables"
    ''' <summary>
    ''' Public fields with no checks; the ranges stay Nothing and FormulaMultiple stays 0 until
    ''' something assigns them.
    ''' </summary>
    Public ProjStart As Microsoft.Office.Interop.Excel.Range
    Public DenProjStart As Microsoft.Office.Interop.Excel.Range
    Public Location As Microsoft.Office.Interop.Excel.Range
    Public FormulaMultiple As Double
#End Region

#Region "Private instantiation variables"
    Private ActiveWkb As Microsoft.Office.Interop.Excel.Workbook
    Private bTouchedCaption As Boolean
#Region "Registry constants"
    Private Const dmRegFormPrefix As String = "zzfRatioDriver_"
    Private Const dmRegCreateTable As String = "CreateTable"
    Private Const dmRegMultiply As String = "Multiply"
    Private Const dmRegMultiple As String = "Multiple"
    Private Const dmRegDecimals As String = "Decimals"
#End Region
#End Region

#Region "Overridden methods"
    ''' <summary>
    ''' Each call wraps the shared host application in a new ExcelApplication, so nothing is cached
    ''' and every caller gets its own wrapper.
    ''' </summary>
    Public Overrides Function CreateExcelAppAbstraction() As ExcelApplication
        Return New ExcelApplication(mShared.HostApp)
    End Function
#End Region

End Class
