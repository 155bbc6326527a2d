' Call BeginUndo before the edits and EndUndo after them, passing the text that names the
' resulting undo entry.
Namespace DMPresLinkPPT.Interfaces
Public Interface IUndoHelper

    Sub BeginUndo()

    Sub EndUndo(undoEntryText As String)

End Interface

End Namespace
