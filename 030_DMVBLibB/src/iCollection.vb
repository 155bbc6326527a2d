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


    ''' <summary>
    ''' The Visual Basic collection underneath, indexed from 1.
    ''' </summary>
    Public ReadOnly Property Collection As Collection
        Get
            Return gCollection
        End Get
    End Property

    Public Function Count() As Integer
        Return gCollection.Count
    End Function

    ''' <summary>
    ''' An item by its 1-based position or its key.
    ''' </summary>
    Public Function Item(ByVal vIndex As Object) As Object
        Return gCollection(vIndex)
    End Function

    Public Sub Add(ByVal vItem As Object, Optional ByVal vKey As String = Nothing)
        gCollection.Add(vItem, vKey)
    End Sub
End Class
