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

    ''' <summary>
    ''' Adds the style under its name (or vKey), before the 1-based position vBefore when it is
    ''' given, and sorts the collection by name when vSort is set.
    ''' </summary>
    Public Sub Add(ByVal vStyle As StyleBase, Optional ByVal vKey As String = "", Optional ByVal vBefore As Integer = 0, Optional ByVal vSort As Boolean = False)
        If vKey = "" Then vKey = vStyle.Name
        If vBefore > 0 AndAlso vBefore <= Styles.Count Then
            Styles.Add(vStyle, vKey, vBefore)
        Else
            Styles.Add(vStyle, vKey)
        End If
        gCount = Styles.Count
        If vSort Then Sort()
    End Sub

    ''' <summary>
    ''' The style of that name, or Nothing when there is none.
    ''' </summary>
    Public Function Item(ByVal vName As String) As StyleBase
        If vName IsNot Nothing AndAlso Styles.Contains(vName) Then Return Styles(vName)
        Return Nothing
    End Function

    ''' <summary>
    ''' The style at the 1-based position, or Nothing outside 1 to Count.
    ''' </summary>
    Public Function Item(ByVal vIndex As Integer) As StyleBase
        If vIndex < 1 OrElse vIndex > Styles.Count Then Return Nothing
        Return Styles(vIndex)
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return Styles.Count
        End Get
    End Property
End Class
