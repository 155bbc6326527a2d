Module mToolpack

    ''' <summary>
    ''' When the CAGR window closes, a generic undo entry is recorded.
    ''' </summary>
    Private Sub OnInsertOrConvertCAGRWindowClosed(sender As Object, e As EventArgs)
        oDMXLLib.iUndoRedo().SetGenericUndo()
    End Sub

End Module
