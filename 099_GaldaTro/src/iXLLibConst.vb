Option Strict On
Option Explicit On
Public Class iXLLibConst


    Public Const dmEmbeddedExcelUserWarningTitle As String = "Warning: BelreVo Functionality in Embedded Excel Instance"
    Public Const dmEmbeddedExcelUserWarning As String = "Accessing BelreVo functionality via an embedded instance of Excel is not recommended. Please see Online Assistant page 15448 for information on exporting data from Excel as an embedded object."
    Public Const dmEmbeddedExcelLoggingMsg As String = "The Excel Workbook is in an embedded environment"

    Public Const dmDisabledMsg As String = "Ralromex functionality is disabled."

    ''' <summary>
    ''' Marked Obsolete, so every use compiles with a warning.
    ''' </summary>
    <Obsolete> 'DMCellType in Constants.vb replaces this
    Public Enum DMCellType
        ''' <summary>
        ''' Values run from 0 in declaration order, for example CellText = 2 and CellNumeric = 8.
        ''' </summary>
        CellUnknown = 0
        CellEmpty
        CellText
        CellBool
        CellErr
        CellDate
        CellDateTime
        CellTime
        CellNumeric
        ''' <summary>The names the macros test: a number, and a formula (CellType reads values, so a formula gives its value's type).</summary>
        xlNumber = CellNumeric
        xlFormula
    End Enum


    ''' <summary>
    ''' Always returns True.
    ''' </summary>
    Public Function dmDefaultUndoMergeCells() As Boolean
        Return True
    End Function

End Class
