Option Explicit On

Partial Public Class iSrcFiles
    Implements IEnumerable

    ''' <summary>
    ''' Adds a source file at the end.
    ''' </summary>
    Public Sub Add(ByVal vSrcFile As iSrcFile)
        gCollection.Add(vSrcFile)
    End Sub

    ''' <summary>
    ''' The files in the order they were added.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return gCollection.GetEnumerator
    End Function
End Class
