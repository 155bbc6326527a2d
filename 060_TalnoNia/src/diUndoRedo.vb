''' <summary>
''' Public class with no members.
''' </summary>
Public Class diUndoRedo

End Class
