Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The toolbar's formatting and navigation commands (mMacros.Toolbar.vb), as the dispatcher calls
''' them. Like the other entry points, each logs its exceptions instead of throwing them.
''' </summary>
Partial Public Class iGlobal

    ''' <summary>
    ''' The four outer edges, built once and shared by BorderOutline and BorderOutlineLight;
    ''' ReadOnly fixes the array reference, not its elements.
    ''' </summary>
    Private Shared ReadOnly gOutlineEdges As Excel.XlBordersIndex() = {Excel.XlBordersIndex.xlEdgeTop, Excel.XlBordersIndex.xlEdgeBottom, Excel.XlBordersIndex.xlEdgeLeft, Excel.XlBordersIndex.xlEdgeRight}

    ''' <summary>
    ''' GoToBookmark wraps round: with three bookmarks and the tracker at 3, ((3 - 1 + 1) Mod 3 + 3)
    ''' Mod 3 + 1 gives 1, the first.
    ''' </summary>
    Public Sub NextBookmark()
        Try
            mMacros.NextBookmark()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub PrevBookmark()
        Try
            mMacros.PrevBookmark()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resetting the tracker to 0 makes the next NextBookmark land on bookmark 1.
    ''' </summary>
    Public Sub ClearBookmarks()
        Try
            mMacros.ClearBookmarks()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only visible worksheets take part. With four and the active one at index 3, (3 + 1) Mod 4
    ''' gives 0, the first; an active sheet missing from the list has index -1 and also lands on the
    ''' first.
    ''' </summary>
    Public Sub NextWorksheetLoop()
        Try
            mMacros.WorksheetLoop(1)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' From index 0 with four sheets, (-1 Mod 4 + 4) Mod 4 gives 3, the last; adding the count
    ''' keeps the negative Mod result in range.
    ''' </summary>
    Public Sub PrevWorksheetLoop()
        Try
            mMacros.WorksheetLoop(-1)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub ApplySheetStyle()
        Try
            mMacros.ApplySheetStyle()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the one-based index of the first user style the selection carries in
    ''' LastPaintbrushStyleIndex, or 0, and ApplyDMPaintbrush reads it, falling back on the
    ''' paintbrush style at 0.
    ''' </summary>
    Public Sub GetDMPaintbrush()
        Try
            mMacros.GetDMPaintbrush()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub ApplyDMPaintbrush()
        Try
            mMacros.ApplyDMPaintbrush()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' vToggleName must name a cUserSettings field; otherwise GetField returns Nothing, GetValue
    ''' throws and the Catch below logs it. A selection with the last of three styles gets (3 Mod 3)
    ''' + 1 = 1.
    ''' </summary>
    Public Sub ApplyStyleToggle(ByVal vToggleName As String)
        Try
            mMacros.ApplyStyleToggle(vToggleName)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any name other than IndentToggle, RowHeightToggle or ColWidthToggle sets the interior
    ''' colour. The first cell's value is matched against LookFors; a match at 2 of 3 picks setting
    ''' 3.
    ''' </summary>
    Public Sub ApplyLongToggle(ByVal vToggleName As String)
        Try
            mMacros.ApplyLongToggle(vToggleName)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each ; section changes on its own: increasing turns "0" into "0.0", decreasing "0.0" drops
    ''' both dot and digit to give "0", and a format with no dot stays as it is.
    ''' </summary>
    Public Sub IncreaseDecimal()
        Try
            mMacros.ChangeDecimals(1)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub DecreaseDecimal()
        Try
            mMacros.ChangeDecimals(-1)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The first cell's size plus the step goes to the whole selection, never below 1.
    ''' </summary>
    Public Sub IncreaseFontSize()
        Try
            mMacros.ChangeFontSize(1)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub DecreaseFontSize()
        Try
            mMacros.ChangeFontSize(-1)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adding or removing depends only on the first formula cell, so a mixed selection all goes one
    ''' way.
    ''' </summary>
    Public Sub CheckForErrors()
        Try
            mMacros.CheckForErrors()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub LeaderDots()
        Try
            mMacros.LeaderDots()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserting at the selection's first row pushes the selection down one row; the bar row is
    ''' fetched again afterwards.
    ''' </summary>
    Public Sub SumBar()
        Try
            mMacros.SumBar()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the exact command names listed in RowColumnCommand act; any other text does nothing.
    ''' </summary>
    Public Sub RowColumnCommand(ByVal vCommand As String, ByVal vColumns As Boolean)
        Try
            mMacros.RowColumnCommand(vCommand, vColumns)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 8 shows every level Excel allows; 1 collapses to the top level.
    ''' </summary>
    Public Sub ShowOutlineLevels(ByVal vColumns As Boolean, ByVal vExpand As Boolean)
        Try
            mMacros.ShowOutlineLevels(vColumns, vExpand)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Whole columns are assumed when the selection covers every row of the sheet; the lines are
    ''' grouped first, then hidden.
    ''' </summary>
    Public Sub SmartHide()
        Try
            mMacros.SmartHide()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub BorderTop()
        Try
            mMacros.ApplyBorders({Excel.XlBordersIndex.xlEdgeTop})
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub BorderBottom()
        Try
            mMacros.ApplyBorders({Excel.XlBordersIndex.xlEdgeBottom})
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub BorderLeft()
        Try
            mMacros.ApplyBorders({Excel.XlBordersIndex.xlEdgeLeft})
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub BorderRight()
        Try
            mMacros.ApplyBorders({Excel.XlBordersIndex.xlEdgeRight})
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub BorderOutline()
        Try
            mMacros.ApplyBorders(gOutlineEdges)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub BorderOutlineLight()
        Try
            mMacros.ApplyBorders(gOutlineEdges, True)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty array makes ApplyBorders clear every border of the selection, inner ones included.
    ''' </summary>
    Public Sub BorderNone()
        Try
            mMacros.ApplyBorders({})
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The zoom is clamped to 10 to 400: with an interval of 10, 395 goes to 400, not 405.
    ''' </summary>
    Public Sub IncreaseZoom()
        Try
            mMacros.ChangeZoom(1)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub DecreaseZoom()
        Try
            mMacros.ChangeZoom(-1)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The window is set to normal state before Width and Height are set; the sizes are in points.
    ''' </summary>
    Public Sub TrainingWindowSize()
        Try
            mMacros.TrainingWindowSize()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

End Class
