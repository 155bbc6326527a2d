Option Explicit On
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The toolbar's formatting and navigation commands that the dispatcher (108) hands on through
''' iGlobal: bookmarks, sheet loops, AutoColor of a sheet, the sheet style, the paintbrush, the
''' style and value toggles, decimals, font size, error checks, leader dots, the sum bar, rows and
''' columns, borders, zoom and the training window size. Each acts on Excel's selection.
''' </summary>
Partial Module mMacros

#Region " Bookmarks "

    Public Sub NextBookmark()
        GoToBookmark(1)
    End Sub

    Public Sub PrevBookmark()
        GoToBookmark(-1)
    End Sub

    Public Sub ClearBookmarks()
        Bookmarks = New Collection
        BookmarkTracker = 0
    End Sub

    ''' <summary>
    ''' Selects the bookmark after (or before) the current one, going round past the last.
    ''' </summary>
    Private Sub GoToBookmark(ByVal vStep As Integer)
        If Bookmarks Is Nothing OrElse Bookmarks.Count = 0 Then Exit Sub
        BookmarkTracker = ((BookmarkTracker - 1 + vStep) Mod Bookmarks.Count + Bookmarks.Count) Mod Bookmarks.Count + 1
        Dim vTarget As cBookmark = Bookmarks(BookmarkTracker)
        Dim vSheet As Excel.Worksheet = vTarget.Wkb.Worksheets(vTarget.SheetName)
        vTarget.Wkb.Activate()
        vSheet.Activate()
        vSheet.Range(vTarget.Name).Select()
    End Sub

#End Region

#Region " Sheets "

    ''' <summary>
    ''' Activates the next (or previous) visible worksheet, going round from the last to the first.
    ''' </summary>
    Public Sub WorksheetLoop(ByVal vStep As Integer)
        Dim vSheets As New List(Of Excel.Worksheet)
        For Each vSheet As Excel.Worksheet In HostApp.ActiveWorkbook.Worksheets
            If vSheet.Visible = Excel.XlSheetVisibility.xlSheetVisible Then vSheets.Add(vSheet)
        Next
        Dim vIndex As Integer = vSheets.FindIndex(Function(s) s.Name = CType(HostApp.ActiveSheet, Excel.Worksheet).Name)
        If vSheets.Count = 0 Then Exit Sub
        vSheets(((vIndex + vStep) Mod vSheets.Count + vSheets.Count) Mod vSheets.Count).Activate()
    End Sub

    Public Sub ApplySheetStyle()
        Dim vStyle As cStyle = LoadedUserSettings().SheetStyle
        If vStyle Is Nothing Then Exit Sub
        vStyle.Apply(CType(HostApp.ActiveSheet, Excel.Worksheet).Cells)
    End Sub

#End Region

#Region " Paintbrush and toggles "

    ''' <summary>
    ''' Picks up the user style that the selection has; with none, the paintbrush keeps the user's
    ''' paintbrush style.
    ''' </summary>
    Public Sub GetDMPaintbrush()
        Dim vRange As Excel.Range = DMSelection(True)
        If vRange Is Nothing Then Exit Sub
        Dim vStyles As cStyles = LoadedUserSettings().Styles
        LastPaintbrushStyleIndex = 0
        For vIndex As Integer = 1 To vStyles.Count
            If vStyles.Item(vIndex).IsApplied(vRange) Then
                LastPaintbrushStyleIndex = vIndex
                Exit For
            End If
        Next
    End Sub

    Public Sub ApplyDMPaintbrush()
        Dim vRange As Excel.Range = DMSelection(True)
        Dim vSettings As cUserSettings = LoadedUserSettings()
        Dim vStyle As cStyle = If(LastPaintbrushStyleIndex > 0, vSettings.Styles.Item(LastPaintbrushStyleIndex), vSettings.DMPaintbrushStyle)
        If vRange Is Nothing OrElse vStyle Is Nothing Then Exit Sub
        vStyle.Apply(vRange)
    End Sub

    ''' <summary>
    ''' Gives the selection the style after the one it has in the user's style toggle of that name
    ''' (a cUserSettings field, e.g. "CurrencyStyleToggle"), the first when it has none of them.
    ''' </summary>
    Public Sub ApplyStyleToggle(ByVal vToggleName As String)
        Dim vToggle = TryCast(GetType(cUserSettings).GetField(vToggleName).GetValue(LoadedUserSettings()), cStyleToggle)
        Dim vRange As Excel.Range = DMSelection(True)
        If vToggle Is Nothing OrElse vRange Is Nothing OrElse vToggle.Styles.Count = 0 Then Exit Sub
        Dim vNext As Integer = 1
        For vIndex As Integer = 1 To vToggle.Styles.Count
            If vToggle.Styles.Item(vIndex).IsApplied(vRange) Then
                vNext = (vIndex Mod vToggle.Styles.Count) + 1
                Exit For
            End If
        Next
        vToggle.Styles.Item(vNext).Apply(vRange)
    End Sub

    ''' <summary>
    ''' The setting after the one the toggle looks for in vCurrent, the first when it finds none.
    ''' </summary>
    Friend Function NextToggleSetting(ByVal vToggle As cLongToggle, ByVal vCurrent As Object) As Integer
        For vIndex As Integer = 1 To vToggle.LookFors.Count()
            If vCurrent IsNot Nothing AndAlso CInt(vToggle.LookFors.Item(vIndex)) = CInt(vCurrent) Then
                Return CInt(vToggle.Settings.Item((vIndex Mod vToggle.Settings.Count()) + 1))
            End If
        Next
        Return CInt(vToggle.Settings.Item(1))
    End Function

    ''' <summary>
    ''' Gives the selection the setting after the one it has in the user's value toggle of that name:
    ''' the indent (IndentToggle), row height (RowHeightToggle), column width (ColWidthToggle) or,
    ''' for MyColorToggle1 to 5, the cell colour.
    ''' </summary>
    Public Sub ApplyLongToggle(ByVal vToggleName As String)
        Dim vToggle = TryCast(GetType(cUserSettings).GetField(vToggleName).GetValue(LoadedUserSettings()), cLongToggle)
        Dim vRange As Excel.Range = DMSelection(True)
        If vToggle Is Nothing OrElse vRange Is Nothing OrElse vToggle.Settings.Count() = 0 Then Exit Sub
        Dim vCell As Excel.Range = vRange.Cells(1, 1)
        Select Case vToggleName
            Case "IndentToggle" : vRange.IndentLevel = NextToggleSetting(vToggle, vCell.IndentLevel)
            Case "RowHeightToggle" : vRange.EntireRow.RowHeight = NextToggleSetting(vToggle, vCell.EntireRow.RowHeight)
            Case "ColWidthToggle" : vRange.ColumnWidth = NextToggleSetting(vToggle, vCell.ColumnWidth)
            Case Else : vRange.Interior.Color = NextToggleSetting(vToggle, vCell.Interior.Color)
        End Select
    End Sub

#End Region

#Region " Numbers and fonts "

    ''' <summary>
    ''' Shows one decimal more (vStep 1) or less (-1) in the selection's number formats: the format
    ''' of the first cell for all when the user setting says so, else each cell's own.
    ''' </summary>
    Public Sub ChangeDecimals(ByVal vStep As Integer)
        Dim vRange As Excel.Range = DMSelection(True)
        If vRange Is Nothing Then Exit Sub
        If LoadedUserSettings().bSameNumFormatOnIncDecDecimal Then
            vRange.NumberFormat = ChangeFormatDecimals(CStr(vRange.Cells(1, 1).NumberFormat), vStep)
        Else
            For Each vCell As Excel.Range In vRange.Cells
                vCell.NumberFormat = ChangeFormatDecimals(CStr(vCell.NumberFormat), vStep)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The number format with one decimal place more or less in each section: "0.00%" gives
    ''' "0.000%" and "0.0%"; "0" gives "0.0"; General counts as "0".
    ''' </summary>
    Friend Function ChangeFormatDecimals(ByVal vFormat As String, ByVal vStep As Integer) As String
        If String.IsNullOrEmpty(vFormat) OrElse vFormat = "General" Then vFormat = "0"
        Dim vSections As String() = vFormat.Split(";"c)
        For vIndex As Integer = 0 To vSections.Length - 1
            Dim vSection As String = vSections(vIndex)
            Dim vLast As Integer = vSection.LastIndexOfAny({"0"c, "#"c})
            If vLast < 0 Then Continue For
            Dim vStart As Integer = vLast
            While vStart > 0 AndAlso "0#,.".Contains(vSection(vStart - 1))
                vStart -= 1
            End While
            Dim vDot As Integer = vSection.IndexOf("."c, vStart, vLast - vStart + 1)
            If vStep > 0 Then
                vSections(vIndex) = vSection.Insert(vLast + 1, If(vDot < 0, ".0", "0"))
            ElseIf vDot >= 0 Then
                vSections(vIndex) = If(vLast = vDot + 1, vSection.Remove(vDot, 2), vSection.Remove(vLast, 1))
            End If
        Next
        Return String.Join(";", vSections)
    End Function

    Public Sub ChangeFontSize(ByVal vStep As Integer)
        Dim vRange As Excel.Range = DMSelection(True)
        If vRange Is Nothing Then Exit Sub
        vRange.Font.Size = Math.Max(1, CDbl(vRange.Cells(1, 1).Font.Size) + vStep)
    End Sub

    ''' <summary>
    ''' Wraps the selection's formulas in the user's error check, or takes it off again when the
    ''' first formula has it.
    ''' </summary>
    Public Sub CheckForErrors()
        Dim vRange As Excel.Range = DMSelection(True)
        If vRange Is Nothing Then Exit Sub
        Dim vFormulas As List(Of Excel.Range) = (From vCell As Excel.Range In vRange.Cells Where CStr(vCell.Formula).StartsWith("=")).ToList()
        If vFormulas.Count = 0 Then Exit Sub
        Dim vRemove As Boolean = CStr(vFormulas(0).Formula).StartsWith(gIfError) OrElse CStr(vFormulas(0).Formula).StartsWith(gIfIsError)
        For Each vCell As Excel.Range In vFormulas
            If vRemove Then RemoveErrorCheck(vCell) Else AddErrorCheck(vCell, LoadedUserSettings().GetUseIfError())
        Next
    End Sub

    ''' <summary>
    ''' Fills the selection's text out to the cell's edge with dots, or takes the dots off again.
    ''' </summary>
    Public Sub LeaderDots()
        Const cLeaderDotsFormat As String = "@*."
        Dim vRange As Excel.Range = DMSelection(True)
        If vRange Is Nothing Then Exit Sub
        vRange.NumberFormat = If(CStr(vRange.Cells(1, 1).NumberFormat) = cLeaderDotsFormat, "General", cLeaderDotsFormat)
    End Sub

    ''' <summary>
    ''' Puts a sum bar above the selection: a thin row whose cells over the selection are underlined.
    ''' </summary>
    Public Sub SumBar()
        Dim vRange As Excel.Range = DMSelection(True)
        If vRange Is Nothing Then Exit Sub
        Dim vSheet As Excel.Worksheet = vRange.Worksheet
        Dim vRow As Integer = vRange.Row, vFirstColumn As Integer = vRange.Column
        Dim vLastColumn As Integer = vFirstColumn + vRange.Columns.Count - 1
        Dim vBarRow As Excel.Range = vSheet.Rows(vRow)
        vBarRow.Insert()
        vBarRow = vSheet.Rows(vRow)
        vBarRow.RowHeight = dmSumBarRowHeight
        With vSheet.Range(vSheet.Cells(vRow, vFirstColumn), vSheet.Cells(vRow, vLastColumn)).Borders(Excel.XlBordersIndex.xlEdgeBottom)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .Weight = Excel.XlBorderWeight.xlThin
        End With
    End Sub

#End Region

#Region " Rows, columns and borders "

    ''' <summary>
    ''' Runs a row or column command (Insert, Delete, Group, Ungroup, Hide, Unhide, AutoFit) on the
    ''' selection's entire rows, or its entire columns when vColumns is set.
    ''' </summary>
    Public Sub RowColumnCommand(ByVal vCommand As String, ByVal vColumns As Boolean)
        Dim vRange As Excel.Range = DMSelection(True)
        If vRange Is Nothing Then Exit Sub
        Dim vLines As Excel.Range = If(vColumns, vRange.EntireColumn, vRange.EntireRow)
        Select Case vCommand
            Case "Insert" : vLines.Insert()
            Case "Delete" : vLines.Delete()
            Case "Group" : vLines.Group()
            Case "Ungroup" : vLines.Ungroup()
            Case "Hide" : vLines.Hidden = True
            Case "Unhide" : vLines.Hidden = False
            Case "AutoFit" : vLines.AutoFit()
        End Select
    End Sub

    ''' <summary>
    ''' Shows every outline level of the active sheet's rows (or columns), or only the first.
    ''' </summary>
    Public Sub ShowOutlineLevels(ByVal vColumns As Boolean, ByVal vExpand As Boolean)
        Dim vLevels As Integer = If(vExpand, 8, 1)
        Dim vOutline As Excel.Outline = CType(HostApp.ActiveSheet, Excel.Worksheet).Outline
        If vColumns Then vOutline.ShowLevels(ColumnLevels:=vLevels) Else vOutline.ShowLevels(RowLevels:=vLevels)
    End Sub

    ''' <summary>
    ''' Hides the selection's entire columns when whole columns are selected, else its rows, by
    ''' grouping them, so that the outline's button shows them again.
    ''' </summary>
    Public Sub SmartHide()
        Dim vRange As Excel.Range = DMSelection(True)
        If vRange Is Nothing Then Exit Sub
        Dim vColumns As Boolean = vRange.Rows.Count = vRange.Worksheet.Rows.Count
        RowColumnCommand("Group", vColumns)
        RowColumnCommand("Hide", vColumns)
    End Sub

    ''' <summary>
    ''' Draws a thin line on the selection's edges of vEdges, a hairline when vLight is set; with
    ''' no edges, takes all its borders off.
    ''' </summary>
    Public Sub ApplyBorders(ByVal vEdges As Excel.XlBordersIndex(), Optional ByVal vLight As Boolean = False)
        Dim vRange As Excel.Range = DMSelection(True)
        If vRange Is Nothing Then Exit Sub
        If vEdges.Length = 0 Then
            vRange.Borders.LineStyle = Excel.XlLineStyle.xlLineStyleNone
            Exit Sub
        End If
        For Each vEdge In vEdges
            vRange.Borders(vEdge).LineStyle = Excel.XlLineStyle.xlContinuous
            vRange.Borders(vEdge).Weight = If(vLight, Excel.XlBorderWeight.xlHairline, Excel.XlBorderWeight.xlThin)
        Next
    End Sub

#End Region

#Region " Windows "

    ''' <summary>
    ''' Zooms the active window in (vStep 1) or out (-1) by the user's zoom interval, within Excel's
    ''' 10 to 400 percent.
    ''' </summary>
    Public Sub ChangeZoom(ByVal vStep As Integer)
        Dim vWindow As Excel.Window = HostApp.ActiveWindow
        If vWindow Is Nothing Then Exit Sub
        vWindow.Zoom = Math.Min(400, Math.Max(10, CInt(vWindow.Zoom) + vStep * LoadedUserSettings().ZoomInterval))
    End Sub

    ''' <summary>
    ''' Sizes Excel to a 1024 by 768 pixel screen (768 by 576 points), as the lessons are shown.
    ''' </summary>
    Public Sub TrainingWindowSize()
        HostApp.WindowState = Excel.XlWindowState.xlNormal
        HostApp.Width = 768
        HostApp.Height = 576
    End Sub

#End Region

End Module
