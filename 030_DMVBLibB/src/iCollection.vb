Partial Public Class iCollection
    Implements System.Collections.IEnumerable

    Private gCollection As Collection

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ' Allows the object to be in a For Each ... In ... Next loop
    ' Returns an enumerator that can iterate through a collection
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates gCollection directly; if gCollection is Nothing, For Each throws
        ' NullReferenceException.
        Return gCollection.GetEnumerator
    End Function

    Private Sub Class_Initialize_Renamed()
        gCollection = New Collection
    End Sub
End Class
