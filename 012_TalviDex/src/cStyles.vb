' 1-based list of cStyle objects held in a Visual Basic Collection. Styles are looked up by
' position or by name, enumerated in stored order, and rebuilt in name order by Sort. Each style
' is keyed by its FriendlyName, so two styles with one name can't both be held.
Imports EvtaTra
Imports EvtaTra.Utilities

Partial Public Class cStyles
    Implements System.Collections.IEnumerable

    Private gStyles As Collection

    Private Sub Class_Initialize_Renamed()

        gStyles = New Collection
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Public ReadOnly Property Collection As Collection
        Get
            Return gStyles
        End Get
    End Property

    Public Sub Sort()

        Dim lNames As List(Of String)
        Dim vStyles As cStyles
        Dim lStyle As cStyle

        Try

            lNames = New List(Of String)

            For Each lStyle In gStyles
                lNames.Add(lStyle.FriendlyName)
            Next

            ' Plain List.Sort uses the culture-aware default comparer, so "apple" comes before
            ' "Banana".
            lNames.Sort()
            vStyles = New cStyles
            For Each lName As String In lNames
                vStyles.Add(Item(lName))
            Next

            ' gStyles is swapped for the rebuilt collection only at the end, so a failure during
            ' the rebuild leaves the old order in place.
            gStyles = vStyles.Collection
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Public Function GetStyleNames() As List(Of String)

        Dim lNames As List(Of String)
        Dim lCount As Integer
        Dim lIndex As Integer

        Try

            lNames = New List(Of String)

            lCount = gStyles.Count
            For lIndex = 1 To lCount
                lNames.Add(gStyles(lIndex).FriendlyName)
            Next

            Return lNames
        Catch ex As Exception
            Logger.LogError(ex)
            ' Callers get Nothing, not an empty list, when reading fails.
            Return Nothing
        End Try
    End Function

    Public Sub Remove(ByRef Index As Long)

        ' CInt throws when the Long is outside the Integer range.
        Call Remove(CInt(Index))

    End Sub

    ''' <summary>
    ''' Removes the style at the 1-based position.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer)
        gStyles.Remove(Index)
    End Sub

    Public Function Item(ByRef Index As Integer) As cStyle
        Dim lCount As Integer

        ' With no collection the count stays 0, so any index logs a warning and returns Nothing,
        ' as an index below 1 or above Count does; for example, index 4 of 3 items.
        If gStyles Is Nothing Then
        Else
            lCount = gStyles.Count
        End If

        If Index < 1 Or Index > lCount Then
            Logger.LogWarning($"Requested cStyles index {Index} out of bounds.  cStyles contains {lCount} items.")
            Return Nothing
        Else
            Return gStyles(Index)
        End If
    End Function

    Public Function Item(ByRef Index As Long) As cStyle

        Return Item(CInt(Index))
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        Return gStyles.GetEnumerator()
    End Function



    ''' <summary>
    ''' Adds the style under its name, the key Item(name) finds it by.
    ''' </summary>
    Public Sub Add(ByVal vStyle As cStyle)
        gStyles.Add(vStyle, vStyle.FriendlyName)
    End Sub

    ''' <summary>
    ''' The style of that name, or Nothing when there is none.
    ''' </summary>
    Public Function Item(ByVal vName As String) As cStyle
        ' Collection keys compare without regard to case, so Item("total") finds a style named
        ' Total.
        If vName IsNot Nothing AndAlso gStyles.Contains(vName) Then Return gStyles(vName)
        Return Nothing
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return gStyles.Count
        End Get
    End Property
End Class
