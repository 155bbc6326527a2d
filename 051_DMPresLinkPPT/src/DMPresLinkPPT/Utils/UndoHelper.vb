' Forwards undo begin and end calls to the presentation object from mDOM.oDMPPTLib, so callers
' depend only on IUndoHelper.
Imports DMPresLinkPPT.Interfaces

Namespace DMPresLinkPPT.Utils

Public Class UndoHelper
	Implements IUndoHelper

	Public Sub BeginUndo() Implements IUndoHelper.BeginUndo
		mDOM.oDMPPTLib.iPres().BeginUndo()
	End Sub

	Public Sub EndUndo(undoEntryText As String) Implements IUndoHelper.EndUndo
		mDOM.oDMPPTLib.iPres().EndUndo(undoEntryText)
	End Sub

End Class

End Namespace
