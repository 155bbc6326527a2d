' Applies or removes footnote superscript in a one-cell range as a single undoable action. The
' public entry point records the undo state, hands the formatting to the overload, and logs any
' exception so it does not reach the host.
Imports System.Runtime
Imports Excel = Microsoft.Office.Interop.Excel

Public Class FootnoteSuperscriptApplier
    Public Sub FootnoteSuperscript(range As Excel.Range)
        Try

            mDOM.oDMXLLib.iUndoRedo(False).CaptureGenericUndo(range, mDOM.oDMVBLib.iHotKeys(False).ActionNameByActionID("RalroMexExcel.FootnoteSuperscript"))

            ' Runs between CaptureGenericUndo and SetGenericUndo, so the undo step holds the cell
            ' as it was before formatting. If this call throws, SetGenericUndo is skipped and the
            ' error is only logged.
            FootnoteSuperscript(range, mDOM.HostApp)

            mDOM.oDMXLLib.iUndoRedo(False).SetGenericUndo()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\FastTrackXL\FootnoteSuperscript\FootnoteSuperscriptApplier.vb", 26, "FootnoteSuperscript")
        End Try
    End Sub

    ''' <summary>
    ''' Works as a toggle. Text with no superscript gets its footnote run superscripted. Otherwise
    ''' all superscript is cleared.
    ''' </summary>
    Friend Sub FootnoteSuperscript(range As Excel.Range, hostapp As Excel.Application)
        Try
            hostapp.ScreenUpdating = False
            ' A range of more than one cell is left unchanged.
            If range.Count = 1 Then
                ' A Superscript value other than False takes the Else branch and is cleared. One
                ' example is a cell that already holds superscript characters.
                If TryCast(range.Cells(1, 1), Excel.Range).Characters.Font.Superscript.Equals(False) Then
                    Dim indexesToSuperscript = FootnoteSuperscriptOperations.FindIndexesToSuperscript(CStr(TryCast(range.Cells(1, 1), Excel.Range).Value))
                    If indexesToSuperscript.Count = 0 Then
                        Exit Sub
                    Else
                        For Each index In indexesToSuperscript
                            ' FindIndexesToSuperscript returns 0-based string indexes and
                            ' Characters is 1-based, hence index + 1. For example, "Total 12"
                            ' yields 5..7, which formats characters 6 to 8.
                            TryCast(range.Cells(1, 1), Excel.Range).Characters(index + 1, 1).Font.Superscript = True
                        Next
                    End If
                Else
                    TryCast(range.Cells(1, 1), Excel.Range).Characters.Font.Superscript = False
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            ' Finally runs on the Exit Sub above and on a rethrown exception too, so screen
            ' updating is turned back on.
            hostapp.ScreenUpdating = True
        End Try
    End Sub
End Class
