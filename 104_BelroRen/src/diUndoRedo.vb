Imports Microsoft.Office.Interop.Excel
Public Class diUndoRedo

    ''' <summary>
    ''' Builds a new LinkItemInfo for the range on every call; nothing is cached.
    ''' </summary>
    Public Function GetRangeLinkItemInfo(vRange As Range) As LinkItemInfo
        Dim XLLII As LinkItemInfo = New LinkItemInfo(vRange)

        Return XLLII
    End Function


End Class
