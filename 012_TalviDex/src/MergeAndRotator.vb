' Switches a range between merged, upward-rotated text and merged, downward-rotated text, centred
' both ways and wrapped, as one undo step. The undo controller and the action-name lookup come in
' through the constructor. MergeAndRotate captures the range before changing it and sets the undo
' afterwards.
Imports DMInterfaces
Imports Excel = Microsoft.Office.Interop.Excel

Public Class MergeAndRotator
    Private ReadOnly _undoRedo As IRedoUndoController
    Private ReadOnly _hotKeys As DMVBLibB.iHotKeys

    Friend Sub New(undoRedo As IRedoUndoController, hotKeys As DMVBLibB.iHotKeys)
        _undoRedo = undoRedo
        _hotKeys = hotKeys
    End Sub

    Public Sub MergeAndRotate(range As Excel.Range)
        _undoRedo.CaptureGenericUndo(range, _hotKeys.ActionNameByActionID("RalroMexExcel.MergeAndRotate"))

        ' Only a range that is upward now turns downward. Any other orientation, including
        ' horizontal, becomes upward. Both branches merge the range first.
        If CInt(range.Orientation) = Excel.XlOrientation.xlUpward Then
            range.Merge()
            range.Orientation = Excel.XlOrientation.xlDownward
            range.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            range.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
            range.WrapText = True
        Else
            range.Merge()
            range.Orientation = Excel.XlOrientation.xlUpward
            range.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            range.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
            range.WrapText = True
        End If

        ' Reached only when every step above succeeds, since no Try wraps the formatting.
        _undoRedo.SetGenericUndo()
    End Sub
End Class
