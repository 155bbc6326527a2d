Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The sum summary and contribution analysis written under a block of parts (the selection: one
''' row per part, one column per period).
''' </summary>
Public Module mSumParts

    ''' <summary>
    ''' Insert Sum Summary: a sum bar under each column of the parts, and under it the column's sum.
    ''' </summary>
    Public Sub SummarizeSumParts(ByVal vParts As Excel.Range)
        Dim rows As Integer = vParts.Rows.Count
        For column As Integer = 1 To vParts.Columns.Count
            vParts.Cells(rows + 1, column).Value = dmSumBar
            vParts.Cells(rows + 2, column).Formula = "=SUM(" & PartsColumn(vParts, column, False) & ")"
        Next
    End Sub

    ''' <summary>
    ''' Insert Contribution Analysis: after a blank row under the parts, each part's share of its
    ''' column's sum, as a percentage.
    ''' </summary>
    Public Sub SumContribution(ByVal vParts As Excel.Range)
        Dim rows As Integer = vParts.Rows.Count
        For column As Integer = 1 To vParts.Columns.Count
            Dim total As String = PartsColumn(vParts, column, True)
            For row As Integer = 1 To rows
                Dim share As Excel.Range = vParts.Cells(rows + 1 + row, column)
                share.Formula = "=" & CType(vParts.Cells(row, column), Excel.Range).Address(False, False) & "/SUM(" & total & ")"
                share.NumberFormat = "0.0%"
            Next
        Next
    End Sub

    Private Function PartsColumn(ByVal vParts As Excel.Range, ByVal vColumn As Integer, ByVal vRowAbsolute As Boolean) As String
        Dim first As Excel.Range = vParts.Cells(1, vColumn)
        Dim last As Excel.Range = vParts.Cells(vParts.Rows.Count, vColumn)
        Return first.Address(vRowAbsolute, False) & ":" & last.Address(vRowAbsolute, False)
    End Function

End Module
