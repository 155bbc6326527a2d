Imports EvtaTra
Imports Newtonsoft.Json
Partial Friend Class StyleBaseCollection
    Implements System.Collections.IEnumerable
    ''' <summary>
    ''' A VB Collection, indexed from 1. It is not written to JSON.
    ''' </summary>
    <JsonIgnore> Public Styles As New Collection
    Protected gCount As Integer
    Public Function GetStyleNames() As List(Of String)
        Try
            Dim styleNames As New List(Of String)
            Dim styleCount As Integer = Styles.Count
            For i As Integer = 1 To styleCount
                styleNames.Add(Styles.Item(i).Name)
            Next i
            Return styleNames
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
            ' Returns Nothing rather than an empty list when reading any name fails.
            Return Nothing
        End Try
    End Function

    Public Sub Sort()
        Try
            Dim vStyleNames As New List(Of String)
            For Each vStyle As StyleBase In Styles
                vStyleNames.Add(vStyle.Name)
            Next vStyle
            vStyleNames.Sort()
            Dim vTempStyleToggleBases As New StyleBaseCollection
            For Each vStyleName As String In vStyleNames
                vTempStyleToggleBases.Add(Item(vStyleName), "", 0, False)
            Next vStyleName
            ' Styles is only replaced once the sorted copy is complete. On failure the original
            ' order is kept.
            Styles = vTempStyleToggleBases.Styles
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Styles.GetEnumerator
    End Function
End Class
