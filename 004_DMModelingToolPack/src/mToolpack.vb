Imports Excel = Microsoft.Office.Interop.Excel

Public Module mToolpack

    ''' <summary>
    ''' When the CAGR window closes, a generic undo entry is recorded.
    ''' </summary>
    Private Sub OnInsertOrConvertCAGRWindowClosed(sender As Object, e As EventArgs)
        oDMXLLib.iUndoRedo().SetGenericUndo()
    End Sub

    ''' <summary>
    ''' Shows the CAGR window, which inserts a CAGR or converts one; its closing records the undo.
    ''' </summary>
    Public Sub ShowInsertOrConvertCAGRWindow()
        Dim window As New fInsertCAGR()
        AddHandler window.Closed, AddressOf OnInsertOrConvertCAGRWindowClosed
        window.ShowDialog()
    End Sub

    ''' <summary>
    ''' Writes into vEnterHere the compound annual growth rate from the value of vStart to that of
    ''' vEnd over vPeriods periods, as a percentage.
    ''' </summary>
    Public Sub InsertCAGR(ByVal vEnterHere As Excel.Range, ByVal vStart As Excel.Range, ByVal vEnd As Excel.Range, ByVal vPeriods As Integer)
        vEnterHere.Formula = "=(" & vEnd.Address(False, False, Excel.XlReferenceStyle.xlA1, vEnd.Worksheet IsNot vEnterHere.Worksheet) & "/" & vStart.Address(False, False, Excel.XlReferenceStyle.xlA1, vStart.Worksheet IsNot vEnterHere.Worksheet) & ")^(1/" & vPeriods & ")-1"
        vEnterHere.NumberFormat = "0.0%"
    End Sub

    ''' <summary>
    ''' Adds a growth driver to a line item's projected cells (vProjected, one row, a cell a period):
    ''' a row of growth rates inserted under it, each starting at the growth of the last period before
    ''' the projection (0 when it has none), and each projected cell the period before it grown by the
    ''' rate under it. Returns the rates.
    ''' </summary>
    Public Function AddGrowthDriver(ByVal vProjected As Excel.Range, ByVal vDecimals As Integer) As Excel.Range
        vProjected.Offset(1, 0).EntireRow.Insert()
        Dim rates As Excel.Range = vProjected.Offset(1, 0)
        Dim last As Excel.Range = vProjected.Cells(1, 1).Offset(0, -1)
        Dim growth As Double = 0
        If last.Column > 1 AndAlso IsNumeric(last.Value) AndAlso IsNumeric(last.Offset(0, -1).Value) AndAlso Val(last.Offset(0, -1).Value) <> 0 Then growth = CDbl(last.Value) / CDbl(last.Offset(0, -1).Value) - 1
        rates.Value = growth
        rates.NumberFormat = If(vDecimals > 0, "0." & New String("0"c, vDecimals), "0") & "%"
        For column As Integer = 1 To vProjected.Columns.Count
            Dim cell As Excel.Range = vProjected.Cells(1, column)
            cell.Formula = "=" & cell.Offset(0, -1).Address(False, False) & "*(1+" & CType(rates.Cells(1, column), Excel.Range).Address(False, False) & ")"
        Next
        Return rates
    End Function

    ''' <summary>
    ''' Adds a ratio driver to a line item's projected cells (vProjected, one row, a cell a period) over
    ''' its base (vBase, the base line item's projected cells): a row of ratios of the line item to its
    ''' base, inserted under the line item (or at vLocation), each starting at the ratio of the last
    ''' period before the projection (0 when its base is 0), and each projected cell its base times the
    ''' ratio (times vMultiple, when not 0). The caption heads the ratios' row. Returns the ratios.
    ''' </summary>
    Public Function AddRatioDriver(ByVal vProjected As Excel.Range, ByVal vBase As Excel.Range, ByVal vLocation As Excel.Range, ByVal vMultiple As Double, ByVal vDecimals As Integer, ByVal vCaption As String) As Excel.Range
        Dim multiple As Double = If(vMultiple = 0, 1, vMultiple)
        Dim last As Excel.Range = vProjected.Cells(1, 1).Offset(0, -1)
        Dim lastBase As Excel.Range = vBase.Cells(1, 1).Offset(0, -1)
        Dim ratio As Double = 0
        If last.Column > 1 AndAlso IsNumeric(last.Value) AndAlso IsNumeric(lastBase.Value) AndAlso Math.Abs(Val(lastBase.Value)) > 0.000000001 Then ratio = CDbl(last.Value) / CDbl(lastBase.Value) / multiple
        If vLocation Is Nothing Then vProjected.Offset(1, 0).EntireRow.Insert()
        Dim ratios As Excel.Range = If(vLocation Is Nothing, vProjected.Offset(1, 0), CType(vLocation.Cells(1, 1), Excel.Range).Resize(1, vProjected.Columns.Count))
        ratios.Value = ratio
        ratios.NumberFormat = If(vDecimals > 0, "0." & New String("0"c, vDecimals), "0") & "%"
        If vCaption <> "" Then ratios.EntireRow.Cells(1, 1).Value = vCaption
        For column As Integer = 1 To vProjected.Columns.Count
            Dim cell As Excel.Range = vProjected.Cells(1, column)
            cell.Formula = "=" & CType(vBase.Cells(1, column), Excel.Range).Address(False, False) & "*" & CType(ratios.Cells(1, column), Excel.Range).Address(False, False) & If(vMultiple = 0, "", "*" & vMultiple)
        Next
        Return ratios
    End Function

    ''' <summary>
    ''' The cells of a lookup table's cases (the cases' list of its window), stacked a row each as
    ''' AddLookupTable reads them: a case that names no cell is linked to the row under the case
    ''' before it (the window's Guess). Nothing when there is no case, or a case names no range.
    ''' </summary>
    Public Function GuessLookupTableCases(ByVal vCases As IList(Of LookupTableCase)) As DMVBLibB.iCollection
        If vCases.Count = 0 Then Return Nothing
        Dim ranges As New DMVBLibB.iCollection
        Dim previous As Excel.Range = Nothing
        For Each lCase As LookupTableCase In vCases
            If Trim(lCase.CellRef) = "" AndAlso previous IsNot Nothing Then
                lCase.CellRef = "'" & previous.Worksheet.Name & "'!" & previous.Offset(1, 0).Address
                lCase.LinkToCell = True
            End If
            previous = New BelreVo.Utilities.Office.Excel.ExcelApplication(HostApp).SafeGetRange(Trim(lCase.CellRef))
            If previous Is Nothing Then Return Nothing
            ranges.Add(previous)
        Next
        Return ranges
    End Function

    ''' <summary>
    ''' Builds a lookup table at vOutput (its top-left cell) over vCaseCount cases, stacked one row
    ''' each from vFirstCase (a case's row of periods): a row linking to each case, then the bottom
    ''' row choosing, period by period, the case the trigger cell (vTrigger) names by its number.
    ''' The anchor row (vAnchor, the line item), when given, links to the bottom row.
    ''' </summary>
    Public Sub AddLookupTable(ByVal vOutput As Excel.Range, ByVal vCaseCount As Integer, ByVal vFirstCase As Excel.Range, ByVal vTrigger As Excel.Range, ByVal vAnchor As Excel.Range)
        Dim periods As Integer = vFirstCase.Columns.Count
        Dim trigger As String = vTrigger.Cells(1, 1).Address(True, True, Excel.XlReferenceStyle.xlA1, True)
        For column As Integer = 1 To periods
            Dim choices As New List(Of String)
            For caseRow As Integer = 1 To vCaseCount
                Dim caseCell As Excel.Range = vFirstCase.Cells(caseRow, column)
                Dim tableCell As Excel.Range = vOutput.Cells(caseRow, column)
                tableCell.Formula = "=" & caseCell.Address(False, False, Excel.XlReferenceStyle.xlA1, caseCell.Worksheet IsNot vOutput.Worksheet)
                choices.Add(tableCell.Address(False, False))
            Next
            Dim bottomCell As Excel.Range = vOutput.Cells(vCaseCount + 1, column)
            bottomCell.Formula = "=CHOOSE(" & trigger & "," & String.Join(",", choices) & ")"
            If vAnchor IsNot Nothing Then
                vAnchor.Cells(1, column).Formula = "=" & bottomCell.Address(False, False, Excel.XlReferenceStyle.xlA1, bottomCell.Worksheet IsNot vAnchor.Worksheet)
            End If
        Next
    End Sub

End Module
