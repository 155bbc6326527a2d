' Entry-point macros that act on the current Excel selection, the active sheet or the active
' workbook. Most public subs fall back to the host application's selection when no range is
' passed. They then hand the work to a helper object built with the undo/redo and hot key
' services, and log any exception instead of raising it. Formula edits go through TrySetFormula,
' so a formula Excel rejects is logged and skipped. ToggleSign must capture its undo snapshot
' before editing cells and commit it with SetGenericUndo afterwards.
Option Explicit On
Imports DMXLLibB.SafeXLCalls
Imports VB = Microsoft.VisualBasic
Imports xlb = GaldaTro
Imports ISR = DMXLLibB.iXLLibConst.dmInternalSaveRestoreConst
Imports OC = DMXLLibB.iXLLibConst.dmXLCellLevel
Imports DT = GaldaTro.iXLLibConst.DMCellType
Imports Excel = Microsoft.Office.Interop.Excel
Imports BelreVo.Utilities.Office.Excel
Imports BelreVo.Utilities.Office.Excel.ExcelExtensionMethods
Imports EvtaTra.Utilities

Module mMacros

    Private Const gBookmarkPrefix As String = "_bdm.FastTrackBookmark."
    Private Const gBookmarkSuffix As String = ".edm"
    ''' <summary>
    ''' Prefixes that RemoveErrorCheck compares against the start of a cell's formula and that
    ''' AddErrorCheck prepends when wrapping one.
    ''' </summary>
    Private Const gIfError As String = "=IFERROR("
    Private Const gIfIsError As String = "=IF(ISERROR("
    Private Const gCellThreshhold As Integer = 9

    Public Sub MergeAndRotate(Optional ByVal range As Excel.Range = Nothing)
        Try
            ' Nothing means the current selection; if the selection is not a range, the CType cast
            ' throws and the Catch below logs it.
            If range Is Nothing Then range = CType(mDOM.HostApp.Selection, Excel.Range)
            If range Is Nothing Then
                Exit Sub
            End If
            Dim merger As New MergeAndRotator(oDMXLLib.iUndoRedo(False), oDMVBLib.iHotKeys(False))
            merger.MergeAndRotate(range)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Sub QuickDivide(Optional ByVal range As Excel.Range = Nothing, Optional ByVal denominator As Integer = Nothing)
        Try
            If range Is Nothing Then range = CType(mDOM.HostApp.Selection, Excel.Range)
            If range Is Nothing Then
                Exit Sub
            End If
            ' An Integer optional that defaults to Nothing is 0, so passing 0 explicitly behaves
            ' like omitting it and the user's default is used. If that setting is also 0 the macro
            ' stops here, so QuickDivide is never called with a zero denominator.
            If denominator = Nothing Then denominator = LoadedUserSettings().QuickDivideDefaultValue
            If denominator = Nothing Then
                Exit Sub
            End If
            Dim divisorAndMultiplier As New QuickDivisorAndMultiplier(oDMXLLib.iUndoRedo(False), oDMVBLib.iHotKeys(False), mDOM.HostApp)
            divisorAndMultiplier.QuickDivide(range, denominator)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Sub QuickMultiply(Optional ByVal range As Excel.Range = Nothing, Optional ByVal multiplier As Integer = Nothing)
        Try
            If range Is Nothing Then range = CType(mDOM.HostApp.Selection, Excel.Range)
            If range Is Nothing Then
                Exit Sub
            End If
            ' Same defaulting as QuickDivide: 0 means use the user's default, and a zero default
            ' ends the macro.
            If multiplier = Nothing Then multiplier = LoadedUserSettings().QuickMultiplyDefaultValue
            If multiplier = Nothing Then
                Exit Sub
            End If
            Dim divisorAndMultiplier As New QuickDivisorAndMultiplier(oDMXLLib.iUndoRedo(False), oDMVBLib.iHotKeys(False), mDOM.HostApp)
            divisorAndMultiplier.QuickMultiply(range, multiplier)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Sub FootnoteSuperscript(Optional range As Excel.Range = Nothing)
        Try
            If range Is Nothing Then range = CType(mDOM.HostApp.Selection, Excel.Range)
            If range Is Nothing Then
                Exit Sub
            End If
            Dim superscriptApplier As New FootnoteSuperscriptApplier()
            superscriptApplier.FootnoteSuperscript(range)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unwraps a formula previously wrapped by AddErrorCheck. For example, =IFERROR(A1/B1, msg) is
    ''' cut to A1/B1, msg) and then to everything before the comma that precedes msg, giving =A1/B1.
    ''' </summary>
    Private Sub RemoveErrorCheck(ByRef vCell As Excel.Range)

        Dim lUseIFError As Boolean
        Dim lUseIFIsError As Boolean
        Dim lParenFirstPosition As Short
        Dim lFormula As String
        Dim lErrPos As Integer
        Dim lFuncArgPos As Integer
        Dim lNewFormula As String

        lUseIFError = (VB.Left(CStr(vCell.Formula), VB.Len(gIfError)) = gIfError)
        lUseIFIsError = (VB.Left(CStr(vCell.Formula), VB.Len(gIfIsError)) = gIfIsError)

        If lUseIFError = False And lUseIFIsError = False Then
            Exit Sub
        End If

        If lUseIFError Then
            lParenFirstPosition = CShort(VB.Len(gIfError) + 1)
            lFormula = VB.Mid(CStr(vCell.Formula), lParenFirstPosition, VB.Len(vCell.Formula))

            ' assume the error message does not contain any commas
            lErrPos = lFormula.LastIndexOf(mDOM.UserSettings.ErrorMsg)
            ' When the message text is not found, the comma search starts from the last character,
            ' so the cut falls at the formula's final comma.
            If lErrPos < 0 Then lErrPos = lFormula.Length - 1
            lFuncArgPos = lFormula.LastIndexOf(",", lErrPos)
            lNewFormula = lFormula.Substring(0, lFuncArgPos)
            vCell.Formula = "=" & lNewFormula
        ElseIf lUseIFIsError Then
            ' Mid from position 13 drops the 12-character =IF(ISERROR( prefix; the rest goes to
            ' ShaveParenContentsRight, and an equals sign is put back on its result.
            vCell.Formula = "=" & mDOM.oDMVBLib.iString(False).ShaveParenContentsRight(VB.Mid(CStr(vCell.Formula), 13, VB.Len(vCell.Formula)))
        End If

    End Sub

    ''' <summary>
    ''' Non-formulas are left untouched. An existing wrap is removed first so wrappers never nest.
    ''' With IFERROR, =A1/B1 becomes =IFERROR(A1/B1, msg); otherwise it becomes =IF(ISERROR(A1/B1),
    ''' msg, A1/B1).
    ''' </summary>
    Private Sub AddErrorCheck(ByRef vCell As Excel.Range, ByVal vUseIfError As Boolean)

        Dim lNewFormula As String

        If VB.Left(CStr(vCell.Formula), 1) <> "=" Then
            Exit Sub
        End If

        RemoveErrorCheck(vCell)

        If vUseIfError Then
            ' The formula is read again here because RemoveErrorCheck may have just replaced it;
            ' Mid from 2 drops the leading equals sign.
            lNewFormula = gIfError & VB.Mid(CStr(vCell.Formula), 2) & ", " & mDOM.UserSettings.ErrorMsg & ")"
        Else
            lNewFormula = gIfIsError & VB.Mid(CStr(vCell.Formula), 2) & "), " & mDOM.UserSettings.ErrorMsg & ", " & VB.Mid(CStr(vCell.Formula), 2) & ")"
        End If

        TrySetFormula(vCell, lNewFormula)

    End Sub

    Public Sub ToggleSign()
        Try
            Dim selectedRange As Excel.Range = mDOM.DMSelection(True)
            If selectedRange Is Nothing Then
                Logger.LogError("A range is not selected")
                Return
            End If

            ' The undo snapshot of the whole selection must be taken before any cell changes so
            ' the toggle can be undone as one named action.
            Dim captureFlag As xlb.iUndoRedo.dmCaptureFlagType = xlb.iUndoRedo.dmCaptureFlagType.CaptureAll
            oDMXLLib.iUndoRedo(False).CaptureGenericUndo2(selectedRange, oDMVBLib.iHotKeys(False).ActionNameByActionID("RalroMexExcel.ToggleSign"), captureFlag)

            For Each cell As Excel.Range In selectedRange.Cells
                Dim cellType As DT
                Dim cellHasFormula As Boolean
                Dim formula As String
                Try
                    ' Only numeric constants and formulas are touched; text, blanks and other cell
                    ' types pass through unchanged.
                    cellType = oDMXLLib.iRange(False).CellType(cell)
                    If cellType = DT.xlNumber OrElse cellType = DT.xlFormula Then
                        cellHasFormula = cell.HasFormula
                        If cellHasFormula Then
                            formula = cell.Formula
                            If ShouldRemoveNegativeSignAndParens(formula) Then
                                ' Strips the outer wrap. For =-(A1+B1) (length 9), Remove(1,2)
                                ' gives =A1+B1), and Remove(6) then drops the final parenthesis,
                                ' giving =A1+B1.
                                Dim strippedFormula As String = formula.Remove(1, 2).Remove(formula.Length - 3)
                                TrySetFormula(cell, strippedFormula)
                            Else
                                ' Any other formula is negated by wrapping it, so =A1+B1 becomes
                                ' =-(A1+B1); applying ToggleSign twice restores the original.
                                Dim formulaWithSignAndParens = $"=-({formula.Substring(1)})"
                                TrySetFormula(cell, formulaWithSignAndParens)
                            End If
                        ElseIf cellType = DT.xlNumber Then
                            ' Constant numbers are negated in place.
                            cell.Value() = -cell.Value()
                        End If
                    End If
                Catch ex As Exception
                    ' A failure on one cell is logged and the loop moves on, so the other cells
                    ' still toggle and the undo capture is still committed.
                    Logger.LogError($"Failed to process a cell. Cell Type: {cellType}, Has Formula: {cellHasFormula}, Formula: {formula}", ex)
                End Try
            Next
            oDMXLLib.iUndoRedo(False).SetGenericUndo()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether a formula is exactly a negated parenthesised expression. The text check
    ''' alone would also accept =-(A1)+(B1), whose parentheses do not enclose the whole body. The
    ''' token check therefore drops the first two tokens and the last one, and requires every
    ''' remaining token to have Level above zero.
    ''' </summary>
    Private Function ShouldRemoveNegativeSignAndParens(formula As String) As Boolean
        If Not formula.StartsWith("=-(") OrElse Not formula.EndsWith(")") Then
            Return False
        End If

        Dim excelFormula As New ExcelFormula(formula)
        Dim filteredTokens = excelFormula.Skip(2).Take(excelFormula.Count - 3)

        ' If no inner tokens are parsed, the formula is treated as not wrapped, so ToggleSign
        ' wraps it again rather than stripping it.
        If Not filteredTokens.Any() Then
            Logger.LogError($"No inner tokens parsed from Excel formula. Formula: {formula}, Total Token Count: {excelFormula.Count}")
            Return False
        End If

        Return filteredTokens.All(Function(t) t.Level > 0)
    End Function

    ''' <summary>
    ''' Thin wrapper that applies the user's row style toggle at the given index.
    ''' </summary>
    Public Sub ApplyRowStyleToggle1(Optional ByVal vToggleIndex As Integer = 0)

        ApplyRowColumnStyleToggle(cRowColumnStyleToggle.Orientation.Row, vToggleIndex)

    End Sub

    ''' <summary>
    ''' Column counterpart of ApplyRowStyleToggle1.
    ''' </summary>
    Public Sub ApplyColumnStyleToggle1(Optional ByVal vToggleIndex As Integer = 0)

        ApplyRowColumnStyleToggle(cRowColumnStyleToggle.Orientation.Column, vToggleIndex)

    End Sub

    Public Sub QuickVersionUp()
        Try
            Dim excelApp As Excel.Application = DMUtilities.ExcelUtils.GetTopApp()
            If excelApp Is Nothing Then
                Throw New Exception("Unable to access active Excel application")
            End If

            Dim wkb As Excel.Workbook = excelApp.ActiveWorkbook
            If wkb Is Nothing Then
                DMVBLibB.iScreen.DMMsgBox("", "Please have a workbook open in order to use Quick Version Up.")
                Exit Sub
            End If

            Dim isNew As Boolean = wkb.IsNewWorkbook()
            Dim extension As String = ""
            ' The full name is split to find the extension. A workbook with no extension, like a
            ' new unsaved one, is routed to the Save As dialog below.
            Dim initialFilenamePart As String = DMVBLibB.iString.StripFileExt2(wkb.FullName, ".")
            Dim filename As String
            Dim path As String = ""
            DMVBLibB.iString.SplitFileName2(initialFilenamePart, path, extension)

            filename = DMVBLibB.iFile.IncrementFilenameVersion(wkb.FullName, isNew)
            If Not isNew AndAlso Not extension = "" Then
                Dim tempState As New xlb.iXLState
                ' Application state is saved here and restored in the Finally block, which also
                ' runs on the Exit Sub paths inside the Try.
                tempState.SaveState(88)
                Dim lSkipSave As Boolean = False
                Try
                    If IncrementedWorkbookAlreadyExists(excelApp, filename) Then
                        ' Yes falls through to SaveAs and overwrites the existing file. No opens
                        ' the Save As dialog prefilled with the incremented name, and cancelling
                        ' that dialog skips the final Save. Cancel skips saving entirely.
                        Dim alertResults As MsgBoxResult = DMVBLibB.iScreen.DMMsgBox("", "There is already a workbook with the incremented version name, would you like to overwrite?", MsgBoxStyle.YesNoCancel, "Contoso", Nothing, 2)
                        If alertResults = MsgBoxResult.No Then
                            If Not CBool(excelApp.Dialogs(Microsoft.Office.Interop.Excel.XlBuiltInDialog.xlDialogSaveAs).Show(filename)) Then lSkipSave = True
                            Exit Sub
                        ElseIf alertResults = MsgBoxResult.Cancel Then
                            lSkipSave = True
                            Exit Sub
                        End If
                    End If

                    wkb.SaveAs(Filename:=filename)
                Catch ex As Exception
                    Logger.LogError(ex)
                Finally
                    tempState.RestoreState()
                    ' Runs after the state is restored unless a cancel path set lSkipSave, so the
                    ' workbook is saved under whatever name it now has.
                    If Not lSkipSave Then wkb.Save()
                End Try
            Else
                ' New or extension-less workbooks get no overwrite check; the user picks the
                ' location in the Save As dialog prefilled with the incremented name.
                excelApp.Dialogs(Microsoft.Office.Interop.Excel.XlBuiltInDialog.xlDialogSaveAs).Show(filename)
            End If
        Catch ex As Exception
            Logger.LogError(ex)
            DMVBLibB.iScreen.DMMsgBox("", "Failed to Quick Version Up. If this issue persists please contact Contoso Support.")
        End Try
    End Sub

    ''' <summary>
    ''' For URL paths, existence is tested by trying to open and close the workbook, because
    ''' File.Exists checks only the file system. Local paths rely on File.Exists. If an error
    ''' escapes, it is logged and the default False is returned.
    ''' </summary>
    Private Function IncrementedWorkbookAlreadyExists(excelApp As Excel.Application, fileName As String) As Boolean
        Try
            Dim tempWorkbook As Excel.Workbook
            If DMUtilities.Win.PathIsURL(fileName) Then
                Try
                    tempWorkbook = excelApp.Workbooks.Open(Filename:=fileName)
                    tempWorkbook.Close()
                Catch ex As Exception
                End Try
            End If

            Return tempWorkbook IsNot Nothing Or System.IO.File.Exists(fileName)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' vShhh suppresses both the confirmation prompt and the failure message, for use from other
    ''' code.
    ''' </summary>
    Public Sub ResetUsedRange(Optional ByVal vWks As Excel.Worksheet = Nothing, Optional ByVal vShhh As Boolean = False)

        Dim lLastRow As Integer
        Dim lLastCol As Integer

        ' Any error jumps to Err_Handler, which logs it and reports it before ending the sub.
        On Error GoTo Err_Handler

        If vWks Is Nothing Then
            vWks = CType(mDOM.HostApp.ActiveSheet, Excel.Worksheet)
        End If
        If vWks Is Nothing Then Exit Sub
        If vWks.Type <> Excel.XlSheetType.xlWorksheet Then Exit Sub

        If Not vShhh Then
            If DMVBLibB.iScreen.DMMsgBox("", "This optimization tool will reduce the used range of this worksheet by deleting any portions of the used range beyond the worksheet's last data value.  Please be advised that all formatting beyond the last data value will be lost and that this operation cannot be undone.  We strongly recommend you SAVE YOUR WORK before continuing." & vbCr & vbCr & "Are you sure you wish to continue?", MsgBoxStyle.OkCancel, "Contoso") <> MsgBoxResult.Ok Then
                Exit Sub
            End If
        End If

        ' The last cell Excel records can lie beyond the real data, which is what makes trimming
        ' worthwhile.
        Dim tempLast As Excel.Range = TryGetSpecialCells(vWks.Range("A1"), Excel.XlCellType.xlCellTypeLastCell)
        If tempLast Is Nothing Then
            Logger.LogError("Failed to get last cell of worksheet")
            Return
        End If
        lLastRow = tempLast.Row
        lLastCol = tempLast.Column

        Dim lt As Excel.Range = xlb.iWorksheet.FindLastUsedCell(vWks)
        If lt Is Nothing Then
            Exit Sub
        End If

        Dim ltRow As Integer = lt.Row
        Dim ltColumn As Integer = lt.Column

        ' Deletes whole rows between the data and the recorded end. For example, with data ending
        ' at row 120 and the last cell at row 500, rows 121 to 500 are removed.
        If ltRow < lLastRow Then
            vWks.Range(vWks.Cells(ltRow + 1, 1), vWks.Cells(lLastRow, 1)).EntireRow.Delete()
        End If

        ' Same trimming for columns, using whole columns from row 1.
        If ltColumn < lLastCol Then
            vWks.Range(vWks.Cells(1, ltColumn + 1), vWks.Cells(1, lLastCol)).EntireColumn.Delete()
        End If

        ' Reading UsedRange makes Excel re-evaluate the used range after the deletions; only the
        ' read matters here.
        Dim lUsed As String = vWks.UsedRange.Address

        Exit Sub

Err_Handler:
        Logger.LogError(Err.Description)
        If Not vShhh Then
            DMVBLibB.iScreen.DMMsgBox("", "Failed to reset the used range of this worksheet.")
        End If

    End Sub

    Private Function GetExcelXlbFileName() As String
        ' -1 marks a version string the utility could not convert; an integer n gives the file
        ' name ExcelN.xlb.
        Dim officeVersion As Integer = DMVBLibB.VersionUtility.OfficeVersionToInteger(mDOM.HostApp.Version)
        If officeVersion = -1 Then
            Return Nothing
        Else
            Return "Excel" & officeVersion & ".xlb"
        End If
    End Function


    ''' <summary>
    ''' Sets the cell's formula; a formula Excel refuses is logged and False is returned.
    ''' </summary>
    Private Function TrySetFormula(ByVal vCell As Excel.Range, ByVal vFormula As String) As Boolean
        Try
            vCell.Formula = vFormula
            Return True
        Catch ex As Exception
            Logger.LogError($"Could not set the formula {vFormula}", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The range's special cells of that type, Nothing when there are none (Excel throws then).
    ''' </summary>
    Private Function TryGetSpecialCells(ByVal vRange As Excel.Range, ByVal vType As Excel.XlCellType) As Excel.Range
        Try
            Return vRange.SpecialCells(vType)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cycles the selection through the user's row (or column) style toggle.
    ''' </summary>
    Private Sub ApplyRowColumnStyleToggle(ByVal vOrientation As cRowColumnStyleToggle.Orientation, ByVal vToggleIndex As Integer)
        ' Picks the row or column toggle from the user settings. A missing toggle or a selection
        ' that is not a range makes the macro do nothing.
        Dim vToggle As cRowColumnStyleToggle = If(vOrientation = cRowColumnStyleToggle.Orientation.Row, UserSettings.RowStyleToggle1, UserSettings.ColumnStyleToggle1)
        Dim vSelection As Excel.Range = TryCast(HostApp.Selection, Excel.Range)
        If vToggle Is Nothing OrElse vSelection Is Nothing Then Return
        ' The toggle index and the toggle's own style list travel with the selection, so Apply
        ' works out which style comes next.
        vToggle.Apply(New StyleInformation(vSelection, vToggleIndex, vOrientation, vToggle.Styles))
    End Sub
End Module
