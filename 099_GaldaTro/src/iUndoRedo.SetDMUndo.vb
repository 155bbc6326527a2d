Partial Public Class iUndoRedo

    ''' <summary>
    ''' Hands Excel's Undo command to the DM undo: it takes the caption of the last step recorded
    ''' and runs the DM undo macro (dmUndoMacro). Without a recorded step Excel's Undo is left as it is.
    ''' </summary>
    Public Sub SetDMUndo()
        Dim vCaption As String = ""
        If DMUndoSet(vCaption) Then mDOM.HostApp.OnUndo(vCaption, dmUndoMacro)
    End Sub

End Class
