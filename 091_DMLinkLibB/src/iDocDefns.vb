Partial Public Class iDocDefns
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' Created empty by the constructor. GetEnumerator walks it in the order items were added.
    ''' </summary>
    Private gCol As Microsoft.VisualBasic.Collection
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates gCol directly, so this throws if gCol is Nothing.
        GetEnumerator = gCol.GetEnumerator()
    End Function

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Initialize_Renamed()
        gCol = New Microsoft.VisualBasic.Collection
    End Sub
End Class
