' Traces the dependents of each selected cell by running Excel's own Trace Dependents command and
' following the arrows it draws, then lists them in a smart dependents window. InitSmartDependents
' checks that the command exists and is enabled, mutes alerts and screen updates, unhides every
' sheet and calls CalculateDependents. CalculateDependents calls AddDependents once per cell, and
' AddDependents walks the arrows through NavigateArrowToDependent, AddExternalLinks and
' AddInternalLinks. Each dependent is read from HostApp.ActiveCell after an arrow has been
' followed, so these steps move the active sheet and cell, and InitSmartDependents puts them back
' afterwards. Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text

Imports DMInterfaces
Imports DMVBLibB
Imports DMUtilities
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Office.Excel
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

Partial Friend Module mSmartDepsPrecs

    Private _prevCell As Excel.Range
    Private _traceDependents As Office.CommandBarControl

    Private _highlightSelectedPrecedentDependent As Boolean = oDMVBLib.iString(False).ConvertToBool(oDMVBLib.iProduct().DMProductGetRegKeyValue("HighlightSelectedPrecedentDependent", False, "", HKEY_CURRENT_USER))


    Friend Sub InitSmartDependents()
        ' Any failure jumps to ErrHandler, which restores the saved alert and screen-update flags,
        ' the sheet visibility, the arrows and the original selection.
        On Error GoTo ErrHandler
        If Not IsNativeExcelFormulaAuditingEnabled() Then
            Return
        End If

        Dim oSh As Excel.Worksheet, oWb As Excel.Workbook, oSel As Excel.Range, vVisSheets As Object
        ' Saved before they are changed so that both the normal path and ErrHandler can restore
        ' them.
        Dim bDisplayAlerts As Boolean = HostApp.DisplayAlerts
        Dim bScreenUpdate As Boolean = HostApp.ScreenUpdating

        HostApp.DisplayAlerts = False
        HostApp.ScreenUpdating = False

        ' The sheet and workbook come from the selection; with no selection both stay Nothing.
        oSel = DMSelection(True)
        If Not oSel Is Nothing Then
            oSh = oSel.Worksheet
        End If
        If Not oSh Is Nothing Then
            oWb = oSh.Parent
        End If

        ' Following an arrow selects the dependent's sheet, and Excel cannot select a hidden
        ' sheet, so every sheet is shown while the trace runs.
        MakeAllWorksheetsVisible(oWb, vVisSheets)

        Dim deps As List(Of OriginCellDependentsModel)
        Using timeLogger As New OperationTimeLogger("Smart Dependents", "RalroMexExcel.SmartDependents", False)
            deps = CalculateDependents(oSh, oSel, timeLogger)
        End Using


        RestoreWorksheetVisibility(oWb, vVisSheets)

        ' Removes the tracer arrows left by the last cell that was traced.
        oSh.ClearArrows()
        HostApp.ScreenUpdating = bScreenUpdate
        HostApp.DisplayAlerts = bDisplayAlerts

        ' Following the arrows moved the active sheet and cell, so when nothing was found the
        ' original sheet and selection are restored before the message appears.
        If Not deps Is Nothing AndAlso deps.Count > 0 Then
            Dim fs As New VbaForms.fSmartDependents()
            fs.Init(deps, oWb, oSel)
            fs.Show(3)

        Else
            oSh.Activate()
            oSel.Select()
            DMVBLibB.iScreen.DMMsgBox("", "The range you have selected has no dependents.", MsgBoxStyle.OkOnly, "Contoso", Nothing, 0UI)
        End If
        Exit Sub
ErrHandler:
        HostApp.ScreenUpdating = bScreenUpdate
        HostApp.DisplayAlerts = bDisplayAlerts
        ' The sheet is needed for every restore step here, so they are skipped when the failure
        ' came before the selection was resolved.
        If Not oSh Is Nothing Then
            RestoreWorksheetVisibility(oWb, vVisSheets)
            oSh.ClearArrows()
            oSh.Activate()
            oSel.Select()
        End If
    End Sub

    Friend Sub ShowSmartAuditingSettings(ParentHandle As IntPtr)

        Try
            Dim vbaForm As New VbaForms.fSmartAuditingSettings(ParentHandle)

            vbaForm.Show(1)
            ' Runs after Show returns, so turning highlighting off in the settings clears any
            ' highlight that is already shown.
            If HighlightSelectedPrecedentDependent = False Then
                CellHighlighter.RemoveHighlightAndRestoreSelection()
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    Public Function StripOffWorkbook(vAddress As String) As String
        On Error GoTo ErrHandler

        ' The input is assigned first, so an error returns the address unchanged.
        StripOffWorkbook = vAddress
        Dim str As String

        ' For example, "'[Book1.xlsx]Sheet1'!A1" has "]" at position 13, Mid from 14 gives
        ' "Sheet1'!A1", and the quote check restores the start as "'Sheet1'!A1". With no "]",
        ' InStr gives 0 and Mid from 1 keeps the whole text.
        str = Mid$(vAddress, InStr(1, vAddress, "]", vbTextCompare) + 1)

        If "'" = Mid$(vAddress, 1, 1) Then
            str = "'" & str
        End If

        StripOffWorkbook = str

        Exit Function
ErrHandler:
    End Function

    Private Sub AddExternalLinks(originCellModel As OriginCellDependentsModel, ByRef rDepsCount As Long)
        Try
            Const I_EXTERNAL_LINK_ARROW As Integer = 1
            Dim j As Integer

            ' Link 1 of arrow 1 was already taken by AddDependents, so the walk starts at link 2
            ' and counts up until navigation fails.
            j = 2
            Do While NavigateArrowToDependent(originCellModel.OriginCell, I_EXTERNAL_LINK_ARROW, j)
                Dim rActiveCell As Excel.Range

                rActiveCell = HostApp.ActiveCell
                originCellModel.Dependents.Add(rActiveCell)
                j = j + 1
                rDepsCount = rDepsCount + 1
            Loop

            Logger.LogDebug($"NavigateArrowToDependent failed with arrowNumber 1 and linkNumber {j}")

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Function NavigateArrowToDependent(originCell As Excel.Range, arrowNumber As Integer, linkNumber As Integer) As Boolean
        Try
            ' False asks for the arrow toward dependents. The addresses are compared with external
            ' references, so a cell with the same address on another sheet or workbook does not
            ' end the walk.
            Dim cellRange As Excel.Range = originCell.NavigateArrow(False, arrowNumber, linkNumber)
            If cellRange.Address(, , Excel.XlReferenceStyle.xlA1, True) = originCell.Address(, , Excel.XlReferenceStyle.xlA1, True) Then
                Return False
            End If

            ' Callers read HostApp.ActiveCell right after a True result, so the dependent's
            ' workbook and sheet are brought forward.
            If cellRange IsNot Nothing AndAlso VersionUtility.IsVersionEqualOrNewerThan2013(HostApp.Version) Then
                Dim cellsWorksheet As Excel.Worksheet = cellRange.Parent
                cellRange.SafeActivateWorkbook()
                If HostApp.ActiveSheet IsNot cellsWorksheet Then
                    cellsWorksheet.Select()
                End If
            End If

        Catch
            ' Any exception yields False, which ends the callers' loops.
            Return False
        End Try
        Return True
    End Function

    Private Function AddDependents(activeWorksheet As Excel.Worksheet, originCell As Excel.Range, ByRef rDependentsCount As Long) As OriginCellDependentsModel
        Try
            ' Clearing earlier arrows and selecting the cell before running the trace means the
            ' arrows now shown belong only to this origin cell.
            activeWorksheet.ClearArrows()
            originCell.Select()

            _traceDependents.Execute()

            ' When arrow 1, link 1 cannot be followed, the cell has no dependents, and Nothing
            ' tells CalculateDependents to skip it.
            If Not NavigateArrowToDependent(originCell, 1, 1) Then
                Return Nothing
            End If

            Logger.LogDebug($"Adding dependents for {originCell.SafeGetFullAddress()}")

            Dim rActiveCell As Excel.Range = HostApp.ActiveCell
            Dim dependentsModel As New OriginCellDependentsModel(originCell)
            dependentsModel.Dependents.Add(rActiveCell)
            AddExternalLinks(dependentsModel, rDependentsCount)
            AddInternalLinks(dependentsModel, rDependentsCount)
            Return dependentsModel

        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try

    End Function


    Private Sub AddInternalLinks(originCellModel As OriginCellDependentsModel, ByRef rDepsCount As Long)
        Try
            ' Arrow 1 is handled by AddDependents and AddExternalLinks, so internal arrows are
            ' walked from 2 upward, taking link 1 of each.
            Dim i As Integer = 2

            Do While NavigateArrowToDependent(originCellModel.OriginCell, i, 1)
                Dim rActiveCell As Excel.Range = HostApp.ActiveCell
                originCellModel.Dependents.Add(rActiveCell)
                i = i + 1
                rDepsCount = rDepsCount + 1
            Loop

            Logger.LogDebug($"NavigateArrowToDependent failed with arrowNumber {i} and linkNumber 1")
        Catch ex As Exception
            Logger.LogError(Err.Description)
        End Try


    End Sub


    ''' <summary>
    ''' Whether the cell selected in a smart auditing window is highlighted; written back to the
    ''' product's registry key when set.
    ''' </summary>
    Public Property HighlightSelectedPrecedentDependent As Boolean
        Get
            Return _highlightSelectedPrecedentDependent
        End Get
        Set(value As Boolean)
            _highlightSelectedPrecedentDependent = value
            oDMVBLib.iProduct().DMProductSetRegKeyValue("HighlightSelectedPrecedentDependent", value, False, "", HKEY_CURRENT_USER)
        End Set
    End Property

    ''' <summary>
    ''' Selects the range in Excel, behind the smart auditing window (its workbook and sheet are
    ''' activated first); with vFocusExcel, Excel's window takes the focus from vWindow.
    ''' </summary>
    Friend Sub SelectAndFocusOnRangeBehindSAWindow(ByVal vRange As Excel.Range, ByVal vWindow As System.Windows.Window, ByVal vFocusExcel As Boolean)
        ' Filled only once, so it keeps the cell that was active before the first selection made
        ' from a smart auditing window.
        If _prevCell Is Nothing Then _prevCell = HostApp.ActiveCell
        ' The workbook and then the sheet are activated first, because Excel's Select works only
        ' on a range in the active sheet.
        CType(vRange.Worksheet.Parent, Excel.Workbook).Activate()
        vRange.Worksheet.Activate()
        vRange.Select()
        If vFocusExcel Then HostApp.ActiveWindow.Activate()
    End Sub

    ''' <summary>
    ''' The trace runs Excel's own Trace Dependents command (control 486 of the command bars); it
    ''' is kept in _traceDependents, and the tools run only where Excel offers it enabled.
    ''' </summary>
    Private Function IsNativeExcelFormulaAuditingEnabled() As Boolean
        ' FindControl returns Nothing when no such control exists, which makes the check False.
        _traceDependents = HostApp.CommandBars.FindControl(Id:=486)
        Return _traceDependents IsNot Nothing AndAlso _traceDependents.Enabled
    End Function

    ''' <summary>
    ''' Shows every sheet of the workbook; rVisibility keeps how each stood, for
    ''' RestoreWorksheetVisibility.
    ''' </summary>
    Private Sub MakeAllWorksheetsVisible(vWkb As Excel.Workbook, ByRef rVisibility As Object)
        If vWkb Is Nothing Then Return
        ' The states are handed back as Object; RestoreWorksheetVisibility casts them back and
        ' does nothing if the value is Nothing, as when the workbook was Nothing.
        Dim states As New Dictionary(Of Excel.Worksheet, Excel.XlSheetVisibility)
        For Each sheet As Excel.Worksheet In vWkb.Worksheets
            states(sheet) = sheet.Visible
            ' Any state other than visible, including very hidden, is switched to visible.
            If sheet.Visible <> Excel.XlSheetVisibility.xlSheetVisible Then sheet.Visible = Excel.XlSheetVisibility.xlSheetVisible
        Next
        rVisibility = states
    End Sub

    Private Sub RestoreWorksheetVisibility(vWkb As Excel.Workbook, vVisibility As Object)
        Dim states = TryCast(vVisibility, Dictionary(Of Excel.Worksheet, Excel.XlSheetVisibility))
        If states Is Nothing Then Return
        For Each state In states
            ' Only sheets whose visibility has changed are written back.
            If state.Key.Visible <> state.Value Then state.Key.Visible = state.Value
        Next
    End Sub

    ''' <summary>
    ''' The dependents of each cell of the selection, traced one cell at a time; cells without
    ''' dependents are left out.
    ''' </summary>
    Private Function CalculateDependents(vSheet As Excel.Worksheet, vSelection As Excel.Range, vTimeLogger As OperationTimeLogger) As List(Of OriginCellDependentsModel)
        Dim dependents As New List(Of OriginCellDependentsModel)
        Dim dependentsCount As Long = 0
        ' Each cell of the selection is traced on its own, so a selection such as A1:B2 runs four
        ' traces and yields up to four models.
        For Each cell As Excel.Range In vSelection.Cells
            Dim model = AddDependents(vSheet, cell, dependentsCount)
            If model IsNot Nothing Then dependents.Add(model)
        Next
        Return dependents
    End Function
End Module
