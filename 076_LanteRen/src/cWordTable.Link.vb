Option Explicit On

Imports Word = Microsoft.Office.Interop.Word

' The tables a linked Excel range is pasted through: the source's rows and cells as read
' (cXLTable), and the Word table's rows and cells that take them (cWordTable), chosen by the
' table's skip rule.

Partial Friend Class cXLTable

    ''' <summary>
    ''' Reads the Excel range's cells, row by row: each cell's value and its text as Excel shows it.
    ''' </summary>
    Public Sub Load(ByVal vRange As Object)
        DMRows = New cXLRows
        For lRow As Integer = 1 To vRange.Rows.Count
            Dim lXLRow As New cXLRow With {.DMRowIdx = lRow, .DMCells = New cXLCells}
            For lCol As Integer = 1 To vRange.Columns.Count
                Dim lCell As Object = vRange.Cells(lRow, lCol)
                lXLRow.DMCells.Add(New cXLCell With {.DMRowIdx = lRow, .DMColIdx = lCol, .Value = lCell.Value, .FormattedText = CStr(lCell.Text)})
            Next
            DMRows.Add(lXLRow)
        Next
    End Sub

    ''' <summary>True when every cell of the column is empty.</summary>
    Public Function IsBlankColumn(ByVal vCol As Integer) As Boolean
        For lRow As Integer = 1 To DMRows.Count
            If DMRows.Item(lRow).DMCells.Item(vCol).FormattedText <> "" Then Return False
        Next
        Return True
    End Function

End Class

Partial Friend Class cXLRow

    ''' <summary>True when every cell of the row is empty (found once).</summary>
    Public Function IsBlank() As Boolean
        If gIsBlank = mConst.dmYesNoNull.dmNull Then
            gIsBlank = mConst.dmYesNoNull.dmYes
            For lCol As Integer = 1 To DMCells.Count
                If DMCells.Item(lCol).FormattedText <> "" Then gIsBlank = mConst.dmYesNoNull.dmNo
            Next
        End If
        Return gIsBlank = mConst.dmYesNoNull.dmYes
    End Function

End Class

Partial Friend Class cXLRows

    Public Sub Add(ByVal vRow As cXLRow)
        gCollection.Add(vRow)
    End Sub

    Public Function Count() As Integer
        Return gCollection.Count
    End Function

    Public Function Item(ByVal vIndex As Integer) As cXLRow
        Return gCollection(vIndex)
    End Function

End Class

Partial Friend Class cXLCells

    Public Sub Add(ByVal vCell As cXLCell)
        gCollection.Add(vCell)
    End Sub

    Public Function Count() As Integer
        Return gCollection.Count
    End Function

    Public Function Item(ByVal vIndex As Integer) As cXLCell
        Return gCollection(vIndex)
    End Function

End Class

Partial Friend Class cWordRows

    Public Sub Add(ByVal vRow As cWordRow)
        gCollection.Add(vRow)
    End Sub

    Public Function Count() As Integer
        Return gCollection.Count
    End Function

    Public Function Item(ByVal vIndex As Integer) As cWordRow
        Return gCollection(vIndex)
    End Function

End Class

Partial Friend Class cWordCells

    Public Sub Add(ByVal vCell As cWordCell)
        gCollection.Add(vCell)
        Last = gCollection.Count
    End Sub

    Public Function Item(ByVal vIndex As Integer) As cWordCell
        Return gCollection(vIndex)
    End Function

End Class

Partial Friend Class cWordTable

    Public ReadOnly Property Table As Word.Table
        Get
            Return gTable
        End Get
    End Property

    ''' <summary>
    ''' The Word table's rows and cells that take the source's: the rows kept at the top and at the
    ''' bottom stand as they are.
    ''' </summary>
    Public Sub Init(ByVal vTable As Word.Table, ByVal vSkipRule As cSkipRule)
        gTable = vTable
        SkipRule = vSkipRule
        DMRows = New cWordRows
        For lRow As Integer = SkipRule.StetRowsAtTop + 1 To vTable.Rows.Count - SkipRule.StetRowsAtBottom
            Dim lWordRow As New cWordRow With {.DMRowIdx = lRow, .DMCells = New cWordCells}
            For lCol As Integer = 1 To vTable.Columns.Count
                lWordRow.DMCells.Add(New cWordCell With {.Cell = vTable.Cell(lRow, lCol), .DMRowIdx = lRow, .DMColIdx = lCol})
            Next
            DMRows.Add(lWordRow)
        Next
    End Sub

    ''' <summary>
    ''' Puts the source's rows into the table's rows that take them, in order, each cell's text as
    ''' Excel shows it; what does not fit is left out. Where the source's row (or column) is blank
    ''' and the skip rule keeps blank rows (or columns), the Word cells stand as they are. Returns
    ''' the number of cells written.
    ''' </summary>
    Public Function Paste(ByVal vXLTable As cXLTable) As Integer
        Dim lWritten As Integer
        For lRow As Integer = 1 To Math.Min(DMRows.Count, vXLTable.DMRows.Count)
            Dim lWordRow As cWordRow = DMRows.Item(lRow)
            lWordRow.XLRow = vXLTable.DMRows.Item(lRow)
            lWordRow.XLRow.WordRow = lWordRow
            If SkipRule.StetBlankRows AndAlso lWordRow.XLRow.IsBlank() Then Continue For
            For lCol As Integer = 1 To Math.Min(lWordRow.DMCells.Last, lWordRow.XLRow.DMCells.Count)
                If SkipRule.StetBlankCols AndAlso vXLTable.IsBlankColumn(lCol) Then Continue For
                Dim lCell As cWordCell = lWordRow.DMCells.Item(lCol)
                lCell.XLCell = lWordRow.XLRow.DMCells.Item(lCol)
                lCell.Cell.Range.Text = lCell.XLCell.FormattedText
                lWritten += 1
            Next
        Next
        Return lWritten
    End Function

End Class
