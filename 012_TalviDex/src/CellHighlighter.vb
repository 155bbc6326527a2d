' Shows a crosshair around one cell by selecting strips of its row and column in the host Excel
' application, and later puts the selection back on that cell alone. TryHighlightRange is the
' entry point. HighlightCell builds the crosshair and records the cell in _highlightedCell.
' RemoveHighlightAndRestoreSelection reads that field to undo the highlight, even when the cell's
' sheet is no longer active. RemoveMergedCellsFromContinuousRange drops merged cells from each
' strip before the strips are joined and selected.
Imports EvtaTra.Utilities
Imports Excel = Microsoft.Office.Interop.Excel

Module CellHighlighter
    ''' <summary>
    ''' Cell whose crosshair is shown, or Nothing when none is; RemoveHighlightAndRestoreSelection
    ''' clears it.
    ''' </summary>
    Private _highlightedCell As Excel.Range
    Private Const MinCrosshairRadius As Integer = 25

    ''' <summary>
    ''' Returns True only after a single cell is highlighted; a null or multi-cell range, or any
    ''' exception (which is logged), removes any current highlight and returns False.
    ''' </summary>
    Public Function TryHighlightRange(ByVal targetRange As Excel.Range) As Boolean
        Try
            If targetRange IsNot Nothing AndAlso targetRange.Cells.Count = 1 Then
                HighlightCell(targetRange)
                Return True
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        RemoveHighlightAndRestoreSelection()
        Return False
    End Function


    Private Sub HighlightCell(ByVal targetCell As Excel.Range)
        If targetCell Is Nothing OrElse targetCell.Cells.Count <> 1 Then
            Throw New ArgumentException("Input range must be defined and only contain a single cell")
        ElseIf Not ReferenceEquals(targetCell.Worksheet, mDOM.HostApp.ActiveSheet) Then
            Throw New InvalidOperationException("Input range's worksheet must be active prior to attempting to highlight")
        End If
        ' A highlight on another sheet is restored on that sheet first, before _highlightedCell is
        ' replaced.
        If _highlightedCell IsNot Nothing AndAlso Not ReferenceEquals(_highlightedCell.Worksheet, targetCell.Worksheet) Then
            RemoveHighlightAndRestoreSelection()
        End If

        _highlightedCell = targetCell
        Dim row As Excel.Range = _highlightedCell.EntireRow
        Dim col As Excel.Range = _highlightedCell.EntireColumn

        ' Only a row or column whose MergeCells reads as DBNull is cut down to a window around the
        ' cell; otherwise the whole row or column is selected.
        Dim rowIsContinuous As Boolean = row.MergeCells.Equals(DBNull.Value)
        Dim colIsContinuous As Boolean = col.MergeCells.Equals(DBNull.Value)

        If rowIsContinuous Then 'NOTE: if cell is inside a merge, MergeCells is null
            ' Example: column 10 gives offset -9, which reaches column 1; column 40 gives -25, so
            ' with the +25 on the right the strip runs from column 15 to 65.
            Dim crosshairColLeftOffset As Integer = If(_highlightedCell.Column <= MinCrosshairRadius, -1 * (_highlightedCell.Column - 1), -1 * MinCrosshairRadius)
            Dim leftRange As Excel.Range = _highlightedCell.Offset(, crosshairColLeftOffset)

            Dim crosshairColRightOffset As Integer = MinCrosshairRadius
            Dim rightRange As Excel.Range = _highlightedCell.Offset(, crosshairColRightOffset)

            row = _highlightedCell.Worksheet.Range(leftRange, rightRange)
            row = RemoveMergedCellsFromContinuousRange(row)
        End If
        If colIsContinuous Then
            ' Row 100, for instance, gives a strip from row 75 to row 125.
            Dim crosshairRowUpOffset As Integer = If(_highlightedCell.Row <= MinCrosshairRadius, -1 * (_highlightedCell.Row - 1), -1 * MinCrosshairRadius) 'crosshair will be MinCrosshairRadius above, unless its too close to the top edge. Then, the object's top will be the worksheet top
            Dim topCol As Excel.Range = _highlightedCell.Offset(crosshairRowUpOffset, )

            Dim crosshairRowDownOffset As Integer = MinCrosshairRadius '(crosshair will be MinCrosshairRadius below)
            Dim bottomCol As Excel.Range = _highlightedCell.Offset(crosshairRowDownOffset, )

            col = _highlightedCell.Worksheet.Range(topCol, bottomCol)
            col = RemoveMergedCellsFromContinuousRange(col)
        End If

#Disable Warning BC42016
        mDOM.HostApp.Union(row, col).Select()
#Enable Warning BC42016
        ' Makes the target the active cell within the crosshair selection; a merged target is not
        ' activated.
        If _highlightedCell.MergeCells = False Then
            _highlightedCell.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Puts the selection back on the highlighted cell alone. If that cell's sheet is not active,
    ''' it is activated just long enough to select the cell, then the previous sheet is reactivated.
    ''' Errors are logged, and the highlight is forgotten either way.
    ''' </summary>
    Public Sub RemoveHighlightAndRestoreSelection()
        If _highlightedCell IsNot Nothing Then
            Try
                Dim previousSheet As Microsoft.Office.Interop.Excel.Worksheet = CType(mDOM.HostApp.ActiveSheet, Excel.Worksheet)
                Dim highlightSheet As Excel.Worksheet = _highlightedCell.Worksheet
                If Not ReferenceEquals(previousSheet, highlightSheet) Then
                    highlightSheet.Activate()
                    _highlightedCell.Select()
                    previousSheet.Activate()
                Else
                    _highlightedCell.Select()
                End If
            Catch ex As Exception
                Logger.LogError("Unable to remove highlight on the previously highlighted cell", ex)
            End Try
            _highlightedCell = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Splits a strip into runs of consecutive unmerged cells and joins them with Union, so A1:E1
    ''' with C1 merged gives A1:B1 plus D1:E1. Returns Nothing when every cell is merged.
    ''' </summary>
    Private Function RemoveMergedCellsFromContinuousRange(ByVal originalRange As Excel.Range) As Excel.Range
        Dim unmergedRange As Excel.Range = Nothing
        Dim firstRangeInCurrentSet As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim lastRangeInCurrentSet As Microsoft.Office.Interop.Excel.Range = Nothing
        For Each _range As Excel.Range In originalRange.Cells
            If _range.MergeCells = True Then
                'merged cell found, set the last set's first and last cell appropriately and union
                If firstRangeInCurrentSet IsNot Nothing Then
                    Dim setRange As Microsoft.Office.Interop.Excel.Range = originalRange.Worksheet.Range(firstRangeInCurrentSet, lastRangeInCurrentSet)
                    If unmergedRange IsNot Nothing Then
#Disable Warning BC42016
                        unmergedRange = mDOM.HostApp.Union(unmergedRange, setRange)
#Enable Warning BC42016
                    Else
                        unmergedRange = setRange
                    End If
                    ' Clearing only the first cell closes the run; the next unmerged cell restarts
                    ' both ends.
                    firstRangeInCurrentSet = Nothing
                End If
            Else
                'Being here in the loop indicates we are at the start of a new arbitrary length run of continuous cells
                'so if firstCellInCurrentSet doesnt have a value yet, this cell is the first cell in the set
                If firstRangeInCurrentSet Is Nothing Then firstRangeInCurrentSet = _range
                lastRangeInCurrentSet = _range
            End If
        Next
        'This handles run at end of loop
        If firstRangeInCurrentSet IsNot Nothing Then
            Dim setRange As Microsoft.Office.Interop.Excel.Range = originalRange.Worksheet.Range(firstRangeInCurrentSet, lastRangeInCurrentSet)
            If unmergedRange IsNot Nothing Then
#Disable Warning BC42016
                unmergedRange = mDOM.HostApp.Union(unmergedRange, setRange)
#Enable Warning BC42016
            Else
                unmergedRange = setRange
            End If
        End If

        Return unmergedRange
    End Function

    End Module
