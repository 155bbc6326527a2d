Imports System.Text.RegularExpressions
Imports EvtaTra.Utilities
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The smart commands that the dispatcher (108) runs through iGlobal: smart copy, smart fill,
''' smart formula spacing, bookmarks, custom smart cycles and the toggles' popup menus. Each works
''' on Excel's selection with the user's saved settings (cUserSettings).
''' </summary>
Module mSmartCommands

    ''' <summary>
    ''' The user settings, read from the settings store the first time a command needs them.
    ''' </summary>
    Friend Function LoadedUserSettings() As cUserSettings
        If mDOM.UserSettings Is Nothing Then mDOM.UserSettings = mReadWriteModern.LoadUserSettingsFromDatabase()
        Return mDOM.UserSettings
    End Function

#Region " Smart Copy "

    ''' <summary>
    ''' Copies the first column (right) or the first row (down) of the selection across the rest of
    ''' it, per the saved smart copy settings: formulas keep their relative references, numbers are
    ''' copied or, with Adjust, each one is the one before it with Op and Value applied (e.g. "*",
    ''' "1.1"), text is copied when Text is set, and formats go with them when Format is set. With
    ''' Skip, a cell that holds text is left as it is; copying down with StopAtSum ends above the
    ''' first SUM formula.
    ''' </summary>
    Friend Sub SmartCopy(ByVal vRight As Boolean, Optional ByVal vRange As Excel.Range = Nothing)
        Dim s As cUserSettings = LoadedUserSettings()
        vRange = If(vRange, TryCast(HostApp.Selection, Excel.Range))
        If vRange Is Nothing Then Return

        Dim bFormulas, bValues, bText, bSkip, bFormat, bAdjust, bStopAtSum As Boolean
        Dim op, value As String
        If vRight Then
            bFormulas = s.bSmartCopyRightFormulas : bValues = s.bSmartCopyRightValues : bText = s.bSmartCopyRightText
            bSkip = s.bSmartCopyRightSkip : bFormat = s.bSmartCopyRightFormat : bAdjust = s.bSmartCopyRightAdjust
            op = s.SmartCopyRightOp : value = s.SmartCopyRightValue
        Else
            bFormulas = s.bSmartCopyDownFormulas : bValues = s.bSmartCopyDownValues : bText = s.bSmartCopyDownText
            bSkip = s.bSmartCopyDownSkip : bFormat = s.bSmartCopyDownFormat : bAdjust = s.bSmartCopyDownAdjust
            op = s.SmartCopyDownOp : value = s.SmartCopyDownValue : bStopAtSum = s.bSmartCopyDownStopAtSum
        End If

        Dim lines As Integer = If(vRight, vRange.Rows.Count, vRange.Columns.Count)
        Dim length As Integer = If(vRight, vRange.Columns.Count, vRange.Rows.Count)
        For line As Integer = 1 To lines
            Dim source As Excel.Range = If(vRight, vRange.Cells(line, 1), vRange.Cells(1, line))
            Dim previous As Object = source.Value
            For k As Integer = 2 To length
                Dim target As Excel.Range = If(vRight, vRange.Cells(line, k), vRange.Cells(k, line))
                If bStopAtSum AndAlso CStr(target.Formula).ToUpperInvariant().Contains("SUM(") Then Exit For
                If bSkip AndAlso TypeOf target.Value Is String Then Continue For
                If CBool(source.HasFormula) Then
                    If Not bFormulas Then Continue For
                    target.FormulaR1C1 = source.FormulaR1C1
                ElseIf IsNumeric(source.Value) AndAlso Not TypeOf source.Value Is String Then
                    If Not bValues Then Continue For
                    previous = If(bAdjust, ApplyOperation(CDbl(previous), op, value), source.Value)
                    target.Value = previous
                ElseIf source.Value IsNot Nothing Then
                    If Not bText Then Continue For
                    target.Value = source.Value
                Else
                    Continue For
                End If
                If bFormat Then target.NumberFormat = source.NumberFormat
            Next
        Next
    End Sub

    ''' <summary>
    ''' vNumber with the operator (+, -, *, /) and the value applied; another operator or a value
    ''' that is no number leaves vNumber as it is.
    ''' </summary>
    Friend Function ApplyOperation(ByVal vNumber As Double, ByVal vOp As String, ByVal vValue As String) As Double
        Dim operand As Double
        If Not Double.TryParse(vValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, operand) Then Return vNumber
        Select Case Trim(vOp)
            Case "+" : Return vNumber + operand
            Case "-" : Return vNumber - operand
            Case "*", "x" : Return vNumber * operand
            Case "/" : Return If(operand = 0, vNumber, vNumber / operand)
        End Select
        Return vNumber
    End Function

#End Region

#Region " Smart Fill "

    ''' <summary>
    ''' Fills numbers from the active cell: StartValue, then each Interval more, up to EndValue,
    ''' across or down, one every Spacing cells, in the saved style.
    ''' </summary>
    Friend Sub SmartFillNumbers(Optional ByVal vStart As Excel.Range = Nothing)
        Dim s As cUserSettings = LoadedUserSettings()
        vStart = If(vStart, HostApp.ActiveCell)
        If vStart Is Nothing OrElse s.SmartFillNumbersInterval = 0 Then Return
        Dim values As New List(Of Object)
        Dim n As Integer = s.SmartFillNumbersStartValue
        Do While If(s.SmartFillNumbersInterval > 0, n <= s.SmartFillNumbersEndValue, n >= s.SmartFillNumbersEndValue)
            values.Add(n)
            n += s.SmartFillNumbersInterval
        Loop
        FillSeries(vStart, values, s.bSmartFillNumbersAcross, s.SmartFillNumbersSpacing, s.SmartFillNumbersStyle)
    End Sub

    ''' <summary>
    ''' Fills dates from the active cell, one a day, month or year (the saved unit: "d", "m",
    ''' "y"/"yyyy") from the start date to the end date, across or down, one every Spacing cells,
    ''' in the saved style.
    ''' </summary>
    Friend Sub SmartFillDates(Optional ByVal vStart As Excel.Range = Nothing)
        Dim s As cUserSettings = LoadedUserSettings()
        vStart = If(vStart, HostApp.ActiveCell)
        Dim unit As String = If(s.SmartFillDatesDateUnit, "m")
        If vStart Is Nothing Then Return
        Dim interval As String = If(unit = "y", "yyyy", unit)
        Dim values As New List(Of Object)
        Dim first As Date = s.GetSmartFillDateValue(unit, True)
        Dim last As Date = s.GetSmartFillDateValue(unit, False)
        ' Each date is counted from the first, so month ends stay month ends (Jan 31, Feb 28, Mar 31).
        Dim d As Date = first
        Do While d <= last
            values.Add(d)
            d = DateAdd(interval, values.Count, first)
        Loop
        FillSeries(vStart, values, s.bSmartFillDatesAcross, s.SmartFillDatesSpacing, s.SmartFillDatesStyle)
    End Sub

    Private Sub FillSeries(ByVal vStart As Excel.Range, ByVal vValues As List(Of Object), ByVal vAcross As Boolean, ByVal vSpacing As Integer, ByVal vStyle As cStyle)
        Dim stepSize As Integer = Math.Max(vSpacing, 1)
        For i As Integer = 0 To vValues.Count - 1
            Dim cell As Excel.Range = If(vAcross, vStart.Offset(0, i * stepSize), vStart.Offset(i * stepSize, 0))
            cell.Value = vValues(i)
            If vStyle IsNot Nothing Then vStyle.Apply(cell)
        Next
    End Sub

#End Region

#Region " Smart Formula "

    ''' <summary>
    ''' Copies the formula of the selection's first cell along the selection (down, or across with
    ''' vAcross), one formula every vFormulaSpacing cells, so that its references move
    ''' vReferenceSpacing cells a step: down when vReferencesDown, else across. Row spacing moves
    ''' both down, column spacing both across, and the transpose copies across while the
    ''' references move down.
    ''' </summary>
    Friend Sub SmartFormula(ByVal vAcross As Boolean, ByVal vFormulaSpacing As Integer, ByVal vReferencesDown As Boolean, ByVal vReferenceSpacing As Integer, Optional ByVal vRange As Excel.Range = Nothing)
        vRange = If(vRange, TryCast(HostApp.Selection, Excel.Range))
        If vRange Is Nothing Then Return
        Dim source As Excel.Range = vRange.Cells(1, 1)
        If Not CBool(source.HasFormula) Then Return
        Dim formula As String = CStr(source.FormulaR1C1)
        Dim spacing As Integer = Math.Max(vFormulaSpacing, 1)
        Dim length As Integer = If(vAcross, vRange.Columns.Count, vRange.Rows.Count)
        Dim k As Integer = 1
        Do While k * spacing < length
            Dim placeRows As Integer = If(vAcross, 0, k * spacing), placeColumns As Integer = If(vAcross, k * spacing, 0)
            Dim moveRows As Integer = If(vReferencesDown, k * vReferenceSpacing, 0), moveColumns As Integer = If(vReferencesDown, 0, k * vReferenceSpacing)
            source.Offset(placeRows, placeColumns).FormulaR1C1 = ShiftRelativeReferences(formula, moveRows - placeRows, moveColumns - placeColumns)
            k += 1
        Loop
    End Sub

    ''' <summary>
    ''' Shows the row (or column) spacing form, which saves the spacings chosen; False when it is
    ''' cancelled. Kept apart so that the commands run without loading the form's window types.
    ''' </summary>
    Friend Function SpacingFormConfirmed(ByVal vRows As Boolean) As Boolean
        Dim form As VbaForms.fSmartFmlaSpacing = If(vRows, CType(New fSmartFormulaRowSpacing(), VbaForms.fSmartFmlaSpacing), New fSmartFormulaColumnSpacing())
        form.ShowDialog()
        Return CBool(form.DialogResult)
    End Function

    Private ReadOnly ReferencePattern As New Regex("(?<![A-Za-z_\.])R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?(?![A-Za-z_\(])")

    ''' <summary>
    ''' The R1C1 formula with its relative row and column offsets moved by vRows and vColumns
    ''' (absolute parts stay).
    ''' </summary>
    Friend Function ShiftRelativeReferences(ByVal vFormulaR1C1 As String, ByVal vRows As Integer, ByVal vColumns As Integer) As String
        Return ReferencePattern.Replace(vFormulaR1C1, Function(m) "R" & ShiftPart(m.Groups(1).Value, vRows) & "C" & ShiftPart(m.Groups(2).Value, vColumns))
    End Function

    Private Function ShiftPart(ByVal vPart As String, ByVal vBy As Integer) As String
        If vPart <> "" AndAlso Not vPart.StartsWith("[") Then Return vPart
        Dim offset As Integer = If(vPart = "", 0, CInt(vPart.Trim("["c, "]"c))) + vBy
        Return If(offset = 0, "", "[" & offset & "]")
    End Function

#End Region

#Region " Smart Precedents "

    ''' <summary>
    ''' The ranges that the reference pieces of the origin cell's formula name, each with its piece:
    ''' on the cell's sheet, or on the sheet of its workbook that the reference names. A name, or a
    ''' reference into another workbook that can't be found, gives none.
    ''' </summary>
    Friend Function PrecedentRanges(ByVal vOriginCell As Excel.Range, ByVal vPieces As GaldaTro.iFormula.FmlaPiece()) As List(Of KeyValuePair(Of GaldaTro.iFormula.FmlaPiece, Excel.Range))
        Dim result As New List(Of KeyValuePair(Of GaldaTro.iFormula.FmlaPiece, Excel.Range))
        For Each piece In If(vPieces, {})
            If Not piece.IsRange Then Continue For
            Dim reference As String = piece.ThePiece.Trim()
            Dim bang As Integer = reference.LastIndexOf("!"c)
            Try
                Dim sheet As Excel.Worksheet = vOriginCell.Worksheet
                If bang >= 0 Then sheet = CType(sheet.Parent, Excel.Workbook).Worksheets(reference.Substring(0, bang).Trim("'"c).Replace("''", "'"))
                result.Add(New KeyValuePair(Of GaldaTro.iFormula.FmlaPiece, Excel.Range)(piece, sheet.Range(reference.Substring(bang + 1))))
            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogWarning($"No range for the reference {reference}: {ex.Message}")
            End Try
        Next
        Return result
    End Function

    ''' <summary>
    ''' The smart precedents form for the origin cell. Kept apart so that the command runs without
    ''' loading the form's window types when there is nothing to show.
    ''' </summary>
    Friend Sub ShowSmartPrecedents(ByVal vOriginCell As Excel.Range)
        Dim form As New VbaForms.fSmartPrecedents()
        form.Init(vOriginCell)
        form.Show(3)
    End Sub

#End Region

#Region " Bookmarks "

    ''' <summary>
    ''' Adds the selection to the bookmarks (its workbook, sheet and address) and makes it the
    ''' current one; the same place is not added twice.
    ''' </summary>
    Friend Sub AddBookmark(Optional ByVal vRange As Excel.Range = Nothing)
        vRange = If(vRange, TryCast(HostApp.Selection, Excel.Range))
        If vRange Is Nothing Then Return
        If mDOM.Bookmarks Is Nothing Then mDOM.Bookmarks = New Collection
        Dim sheet As Excel.Worksheet = vRange.Worksheet
        Dim bookmark As New cBookmark With {.Wkb = CType(sheet.Parent, Excel.Workbook), .SheetName = sheet.Name, .Name = CStr(vRange.Address)}
        For i As Integer = 1 To mDOM.Bookmarks.Count
            Dim existing As cBookmark = mDOM.Bookmarks(i)
            If existing.Wkb Is bookmark.Wkb AndAlso existing.SheetName = bookmark.SheetName AndAlso existing.Name = bookmark.Name Then
                mDOM.BookmarkTracker = i
                Return
            End If
        Next
        mDOM.Bookmarks.Add(bookmark)
        mDOM.BookmarkTracker = mDOM.Bookmarks.Count
    End Sub

#End Region

#Region " Smart Cycles and Toggle Menus "

    Private Const MySmartCycleField As String = "MyStyleToggle"

    ''' <summary>
    ''' The user's custom smart cycles (MyStyleToggle1 to 15): for each, its name and the names of
    ''' its styles in cycle order; a cycle that is not set gives an empty name and no styles.
    ''' </summary>
    Friend Function CustomSmartCycleInfo() As Object()
        Dim s As cUserSettings = LoadedUserSettings()
        Dim info As New List(Of Object)
        For n As Integer = 1 To 15
            Dim cycle = TryCast(ToggleOf(s, MySmartCycleField & n), cStyleToggle)
            info.Add(New Object() {If(cycle?.Name, ""), If(cycle?.Styles?.GetStyleNames()?.ToArray(), New String() {})})
        Next
        Return info.ToArray()
    End Function

    ''' <summary>
    ''' Gives the selection style vStyleNum (1-based) of custom smart cycle vCustomSmartCycleNum.
    ''' </summary>
    Friend Sub ApplySmartCycleStyle(ByVal vCustomSmartCycleNum As Integer, ByVal vStyleNum As Integer)
        Dim cycle = TryCast(ToggleOf(LoadedUserSettings(), MySmartCycleField & vCustomSmartCycleNum), cStyleToggle)
        Dim selection = TryCast(HostApp.Selection, Excel.Range)
        If cycle Is Nothing OrElse selection Is Nothing OrElse vStyleNum < 1 OrElse vStyleNum > cycle.Styles.Count Then Return
        cycle.Styles.Item(vStyleNum).Apply(selection)
    End Sub

    ''' <summary>
    ''' The popup menu of a toggle (a cUserSettings field such as "MyColorToggle5" or
    ''' "RowStyleToggle1") as ribbon XML: one button per entry, in cycle order, each running the
    ''' toggle's own command (Apply plus the field name), which steps the selection to the next.
    ''' </summary>
    Friend Function ToggleMenu(ByVal vToggleName As String) As String
        Dim toggle As Object = ToggleOf(LoadedUserSettings(), vToggleName)
        Dim labels As New List(Of String)
        If TypeOf toggle Is cLongToggle Then
            labels.AddRange(CType(toggle, cLongToggle).Settings.OfType(Of Integer)().Select(Function(v) CStr(v)))
        ElseIf TypeOf toggle Is StyleToggleBase Then
            labels.AddRange(If(CType(toggle, StyleToggleBase).Styles.GetStyleNames(), New List(Of String)))
        ElseIf TypeOf toggle Is cStyleToggle Then
            labels.AddRange(If(CType(toggle, cStyleToggle).Styles.GetStyleNames(), New List(Of String)))
        End If
        Dim menu As New Text.StringBuilder
        For i As Integer = 0 To labels.Count - 1
            menu.AppendFormat("<button id=""{0}{1}"" label=""{2}""><Actions><Action ActionID=""RalroMexExcel.Apply{0}"" /></Actions></button>",
                              vToggleName, i + 1, Security.SecurityElement.Escape(labels(i)))
        Next
        Return menu.ToString()
    End Function

    Private Function ToggleOf(ByVal vSettings As cUserSettings, ByVal vFieldName As String) As Object
        Dim field = GetType(cUserSettings).GetField(vFieldName)
        Return field?.GetValue(vSettings)
    End Function

#End Region

End Module
