Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' Excel's Undo command handed to GaldaTro's undo (SetDMUndo), as RensaLor's dispatcher calls it.
''' </summary>
Partial Public Class GaldaTroTests

    <Fact>
    Public Sub ExcelsUndoTakesTheLastRecordedStepAndRunsTheDMUndo()
        Dim undo = _lib.iUndoRedo()
        undo.ClearUndoStack()
        undo.SetDMUndo()
        Assert.Equal("", CType(_excel, Excel.ApplicationClass).UndoText)

        undo.CaptureGenericUndo(_sheet.Range("A1"), "Smart Fill")
        undo.SetDMUndo()

        Assert.Contains("Smart Fill", CType(_excel, Excel.ApplicationClass).UndoText)
        Assert.Equal("DMUndo_NET", CType(_excel, Excel.ApplicationClass).UndoProcedure)
    End Sub

End Class
