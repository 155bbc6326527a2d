' Creates a new LinkItemInfo for the given range each time it is called.
Imports Microsoft.Office.Interop.Excel
Public Class diUndoRedo

    Public Function GetRangeLinkItemInfo(vRange As Range) As LinkItemInfo
        Return New LinkItemInfo(vRange)
    End Function


End Class
