Imports EvtaTra.Utilities
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The sheet, window, table and row/column commands of the spreadsheet tools, as the dispatcher
''' runs them on Excel's active workbook, window or selection.
''' </summary>
Module mSheetCommands

    ''' <summary>
    ''' A row's or column's height or width, hidden state and outline level, as CopyRowColInfo found it.
    ''' </summary>
    Friend Structure LineInfo
        Public Size As Object
        Public Hidden As Object
        Public Level As Object
    End Structure

    ''' <summary>
    ''' What the copy commands leave for their paste commands. They run on different threads, so
    ''' these are plain module fields.
    ''' </summary>
    Private _copiedRows As List(Of LineInfo)
    Private _copiedColumns As List(Of LineInfo)
    Private _copiedFormulas As Object

#Region " Window "

    Public Sub MaxWindowSize()
        HostApp.WindowState = Excel.XlWindowState.xlMaximized
    End Sub

    Public Sub WindowMaximize()
        HostApp.ActiveWindow.WindowState = Excel.XlWindowState.xlMaximized
    End Sub

    ''' <summary>
    ''' Switches the workbook's window between maximized and its normal size.
    ''' </summary>
    Public Sub WindowToggle()
        Dim window As Excel.Window = HostApp.ActiveWindow
        window.WindowState = If(window.WindowState = Excel.XlWindowState.xlMaximized, Excel.XlWindowState.xlNormal, Excel.XlWindowState.xlMaximized)
    End Sub

    ''' <summary>
    ''' Places the workbook's window on a part of Excel's usable area: vLeft and vTop as fractions
    ''' of it, vWidth and vHeight likewise (the top half is 0, 0, 1, 0.5).
    ''' </summary>
    Public Sub PlaceWindow(vLeft As Double, vTop As Double, vWidth As Double, vHeight As Double)
        Dim window As Excel.Window = HostApp.ActiveWindow
        window.WindowState = Excel.XlWindowState.xlNormal
        window.Left = HostApp.UsableWidth * vLeft
        window.Top = HostApp.UsableHeight * vTop
        window.Width = HostApp.UsableWidth * vWidth
        window.Height = HostApp.UsableHeight * vHeight
    End Sub

    ''' <summary>
    ''' Centers the workbook's window in Excel's usable area, keeping its size.
    ''' </summary>
    Public Sub WindowCenter()
        Dim window As Excel.Window = HostApp.ActiveWindow
        window.WindowState = Excel.XlWindowState.xlNormal
        window.Left = (HostApp.UsableWidth - window.Width) / 2
        window.Top = (HostApp.UsableHeight - window.Height) / 2
    End Sub

    Public Sub Gridlines()
        HostApp.ActiveWindow.DisplayGridlines = Not HostApp.ActiveWindow.DisplayGridlines
    End Sub

#End Region

#Region " Workbook "

    ''' <summary>
    ''' Activates the first (or, with vLast, the last) visible sheet of the active workbook.
    ''' </summary>
    Public Sub ActivateEndWorksheet(vLast As Boolean)
        Dim sheets As Excel.Sheets = HostApp.ActiveWorkbook.Sheets
        Dim count As Integer = sheets.Count
        For i As Integer = 1 To count
            Dim sheet As Excel.Worksheet = CType(sheets(If(vLast, count + 1 - i, i)), Excel.Worksheet)
            If sheet.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                sheet.Activate()
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets the used range of every worksheet of the active workbook (mMacros.ResetUsedRange),
    ''' once the user agrees; with vShhh without asking.
    ''' </summary>
    Public Sub ResetUsedRanges(Optional vShhh As Boolean = False)
        Dim workbook As Excel.Workbook = HostApp.ActiveWorkbook
        If workbook Is Nothing Then Return
        If Not vShhh AndAlso DMVBLibB.iScreen.DMMsgBox("", "This optimization tool will reduce the used range of every worksheet in this workbook by deleting any portions of the used range beyond each worksheet's last data value.  All formatting beyond the last data value will be lost and this operation cannot be undone." & vbCr & vbCr & "Are you sure you wish to continue?", MsgBoxStyle.OkCancel, "Contoso") <> MsgBoxResult.Ok Then
            Return
        End If
        For Each sheet As Excel.Worksheet In workbook.Worksheets
            mMacros.ResetUsedRange(sheet, True)
        Next
    End Sub

    ''' <summary>
    ''' Deletes the active workbook's names that refer to a deleted range (#REF!), and returns how
    ''' many.
    ''' </summary>
    Public Function CleanUpNames() As Integer
        Dim broken As New List(Of Excel.Name)
        For Each name As Excel.Name In HostApp.ActiveWorkbook.Names
            If CStr(name.RefersTo).Contains("#REF!") Then broken.Add(name)
        Next
        For Each name As Excel.Name In broken
            name.Delete()
        Next
        Return broken.Count
    End Function

#End Region

#Region " Selection "

    ''' <summary>
    ''' The selected cells; a single cell stands for its current region (the table around it).
    ''' </summary>
    Private Function SelectedTable() As Excel.Range
        Dim selection As Excel.Range = DMSelection(True)
        If selection IsNot Nothing AndAlso selection.Cells.Count = 1 Then Return selection.CurrentRegion
        Return selection
    End Function

    ''' <summary>
    ''' Moves the shown decimal point of the selection's numbers three places to the left (vLeft:
    ''' shown in thousands) or back to the right, by a scaling comma after the number format's last
    ''' digit.
    ''' </summary>
    Public Sub ShiftDecimal(vLeft As Boolean)
        Dim selection As Excel.Range = DMSelection(True)
        If selection Is Nothing Then Return
        For Each cell As Excel.Range In selection.Cells
            cell.NumberFormat = ShiftDecimalFormat(CStr(cell.NumberFormat), vLeft)
        Next
    End Sub

    ''' <summary>
    ''' The number format with one scaling comma more (vLeft) or less after the last digit
    ''' placeholder of each of its sections; quoted text, [..] parts and escaped characters stay.
    ''' General counts as "0"; a section without digits (text) stays as it is.
    ''' </summary>
    Friend Function ShiftDecimalFormat(vFormat As String, vLeft As Boolean) As String
        If String.IsNullOrEmpty(vFormat) OrElse String.Equals(vFormat, "General", StringComparison.OrdinalIgnoreCase) Then vFormat = "0"
        Dim result As New System.Text.StringBuilder
        Dim lastDigit As Integer = -1
        Dim sectionStart As Integer = 0
        Dim i As Integer = 0
        While i <= vFormat.Length
            Dim c As Char = If(i < vFormat.Length, vFormat(i), ";"c)
            If c = """"c Then
                Dim close As Integer = vFormat.IndexOf(""""c, i + 1)
                i = If(close < 0, vFormat.Length, close + 1)
                Continue While
            ElseIf c = "["c Then
                Dim close As Integer = vFormat.IndexOf("]"c, i + 1)
                i = If(close < 0, vFormat.Length, close + 1)
                Continue While
            ElseIf c = "\"c OrElse c = "_"c OrElse c = "*"c Then
                i += 2
                Continue While
            ElseIf c = "0"c OrElse c = "#"c OrElse c = "?"c Then
                lastDigit = i
            ElseIf c = ";"c Then
                Dim section As String = vFormat.Substring(sectionStart, Math.Min(i, vFormat.Length) - sectionStart)
                If lastDigit >= 0 Then
                    Dim place As Integer = lastDigit + 1 - sectionStart
                    If vLeft Then
                        section = section.Insert(place, ",")
                    ElseIf place < section.Length AndAlso section(place) = ","c Then
                        section = section.Remove(place, 1)
                    End If
                End If
                result.Append(section)
                If i < vFormat.Length Then result.Append(";"c)
                sectionStart = i + 1
                lastDigit = -1
            End If
            i += 1
        End While
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Wraps the selection's text, or unwraps it when its first cell wraps.
    ''' </summary>
    Public Sub WrapText()
        Dim selection As Excel.Range = DMSelection(True)
        If selection Is Nothing Then Return
        selection.WrapText = Not CBool(If(selection.Cells(1, 1).WrapText, False))
    End Sub

    ''' <summary>
    ''' Right-aligns the selection with the next indent of the user's right indent toggle, after the
    ''' one its first cell has (a cell not right-aligned counts as indent 0).
    ''' </summary>
    Public Sub ApplyRightIndentToggle()
        Dim selection As Excel.Range = DMSelection(True)
        Dim toggle As cLongToggle = LoadedUserSettings().RightIndentToggle
        If selection Is Nothing OrElse toggle Is Nothing OrElse toggle.Settings.Count() = 0 Then Return
        Dim first As Excel.Range = selection.Cells(1, 1)
        Dim current As Integer = If(CInt(first.HorizontalAlignment) = Excel.XlHAlign.xlHAlignRight, CInt(first.IndentLevel), 0)
        selection.HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
        selection.IndentLevel = mMacros.NextToggleSetting(toggle, current)
    End Sub

    ''' <summary>
    ''' Cycles the text of the selection's constants from upper case to lower case to proper case
    ''' and back to upper case, as its first text shows; formulas and numbers stay.
    ''' </summary>
    Public Sub ToggleCase()
        Dim selection As Excel.Range = DMSelection(True)
        If selection Is Nothing Then Return
        Dim texts As New List(Of Excel.Range)
        For Each cell As Excel.Range In selection.Cells
            If Not CBool(cell.HasFormula) AndAlso TypeOf cell.Value Is String Then texts.Add(cell)
        Next
        If texts.Count = 0 Then Return
        Dim first As String = CStr(texts(0).Value)
        Dim mode As VbStrConv = If(first = first.ToUpper(), VbStrConv.Lowercase, If(first = first.ToLower(), VbStrConv.ProperCase, VbStrConv.Uppercase))
        For Each cell As Excel.Range In texts
            cell.Value = StrConv(CStr(cell.Value), mode)
        Next
    End Sub

    ''' <summary>
    ''' Makes the selected table's fonts one point larger (or, with a negative step, smaller; never
    ''' below one point), cell by cell.
    ''' </summary>
    Public Sub ChangeTableSize(vStep As Integer)
        Dim table As Excel.Range = SelectedTable()
        If table Is Nothing Then Return
        For Each cell As Excel.Range In table.Cells
            cell.Font.Size = Math.Max(1, CDbl(cell.Font.Size) + vStep)
        Next
    End Sub

    ''' <summary>
    ''' Gives every selected row the height of the first (AdjustRows), or every selected column the
    ''' width of the first.
    ''' </summary>
    Public Sub AdjustRows()
        Dim selection As Excel.Range = DMSelection(True)
        If selection IsNot Nothing Then selection.RowHeight = selection.Cells(1, 1).RowHeight
    End Sub

    Public Sub AdjustColumns()
        Dim selection As Excel.Range = DMSelection(True)
        If selection IsNot Nothing Then selection.ColumnWidth = selection.Cells(1, 1).ColumnWidth
    End Sub

    ''' <summary>
    ''' Turns the table around the selection into an Excel list (table) with headers, or a list
    ''' back into plain cells.
    ''' </summary>
    Public Sub ToggleList()
        Dim selection As Excel.Range = DMSelection(True)
        If selection Is Nothing Then Return
        If selection.ListObject IsNot Nothing Then
            selection.ListObject.Unlist()
        Else
            selection.Worksheet.ListObjects.Add(Excel.XlListObjectSourceType.xlSrcRange, SelectedTable(), , Excel.XlYesNoGuess.xlYes)
        End If
    End Sub

    ''' <summary>
    ''' Applies the next table style of the user's table style toggle (1 to 5) to the selected table.
    ''' </summary>
    Public Sub ApplyMyTableStyleToggle(vNumber As Integer)
        Dim settings As cUserSettings = LoadedUserSettings()
        Dim toggle As cTableStyleToggle = {settings.MyTableStyleToggle1, settings.MyTableStyleToggle2, settings.MyTableStyleToggle3, settings.MyTableStyleToggle4, settings.MyTableStyleToggle5}(vNumber - 1)
        Dim table As Excel.Range = SelectedTable()
        If toggle Is Nothing OrElse table Is Nothing Then Return
        toggle.Apply(New StyleInformation(table, 0, cRowColumnStyleToggle.Orientation.Row, toggle.Styles))
    End Sub

#End Region

#Region " Copy and paste "

    ''' <summary>
    ''' Keeps the heights, hidden states and outline levels of the selection's rows and the widths,
    ''' hidden states and outline levels of its columns for PasteRowColInfo.
    ''' </summary>
    Public Sub CopyRowColInfo()
        Dim selection As Excel.Range = DMSelection(True)
        If selection Is Nothing Then Return
        _copiedRows = (From row As Excel.Range In selection.Rows Select New LineInfo With {.Size = row.RowHeight, .Hidden = row.EntireRow.Hidden, .Level = row.EntireRow.OutlineLevel}).ToList()
        _copiedColumns = (From column As Excel.Range In selection.Columns Select New LineInfo With {.Size = column.ColumnWidth, .Hidden = column.EntireColumn.Hidden, .Level = column.EntireColumn.OutlineLevel}).ToList()
    End Sub

    ''' <summary>
    ''' Gives the rows and columns from the selection's first cell on what CopyRowColInfo kept: the
    ''' rows and (or) columns, and their size, hidden state and outline level, as the user's paste
    ''' settings choose (in the paste form first, when its "show" setting is on; Cancel ends it).
    ''' </summary>
    Public Sub PasteRowColInfo()
        Dim selection As Excel.Range = DMSelection(True)
        If selection Is Nothing OrElse _copiedRows Is Nothing Then Return
        Dim settings As cUserSettings = LoadedUserSettings()
        If settings.bPasteRowColInfoShow AndAlso Not PasteRowColInfoFormConfirmed() Then Return
        If settings.bPasteRowInfo Then
            For i As Integer = 0 To _copiedRows.Count - 1
                Dim cell As Excel.Range = selection.Cells(1, 1).Offset(i, 0)
                PasteLineInfo(_copiedRows(i), settings, Sub(size) cell.RowHeight = size, cell.EntireRow)
            Next
        End If
        If settings.bPasteColInfo Then
            For i As Integer = 0 To _copiedColumns.Count - 1
                Dim cell As Excel.Range = selection.Cells(1, 1).Offset(0, i)
                PasteLineInfo(_copiedColumns(i), settings, Sub(size) cell.ColumnWidth = size, cell.EntireColumn)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Shows the paste form, which sets the paste settings chosen; False when it is cancelled. Kept
    ''' apart so that the command runs without loading the form's window types.
    ''' </summary>
    Friend Function PasteRowColInfoFormConfirmed() As Boolean
        Dim form As New VbaForms.fPasteRowColInfo()
        form.ShowDialog()
        Return CBool(form.DialogResult)
    End Function

    Private Sub PasteLineInfo(vInfo As LineInfo, vSettings As cUserSettings, vSetSize As Action(Of Object), vLine As Excel.Range)
        If vSettings.bPasteRowColGroupedState AndAlso vInfo.Level IsNot Nothing Then vLine.OutlineLevel = vInfo.Level
        If vSettings.bPasteRowColSize AndAlso vInfo.Size IsNot Nothing Then vSetSize(vInfo.Size)
        If vSettings.bPasteRowColHiddenState AndAlso vInfo.Hidden IsNot Nothing Then vLine.Hidden = vInfo.Hidden
    End Sub

    ''' <summary>
    ''' Keeps the selection's formulas as written, for PasteExactFormulas.
    ''' </summary>
    Public Sub CopyExactFormulas()
        Dim selection As Excel.Range = DMSelection(True)
        If selection IsNot Nothing Then _copiedFormulas = selection.Formula
    End Sub

    ''' <summary>
    ''' Writes the formulas CopyExactFormulas kept from the selection's first cell on, unchanged:
    ''' their references point where the copied ones pointed.
    ''' </summary>
    Public Sub PasteExactFormulas()
        Dim selection As Excel.Range = DMSelection(True)
        If selection Is Nothing OrElse _copiedFormulas Is Nothing Then Return
        Dim formulas As Array = TryCast(_copiedFormulas, Array)
        If formulas Is Nothing Then
            selection.Cells(1, 1).Formula = _copiedFormulas
        Else
            selection.Cells(1, 1).Resize(formulas.GetLength(0), formulas.GetLength(1)).Formula = formulas
        End If
    End Sub

#End Region

End Module
