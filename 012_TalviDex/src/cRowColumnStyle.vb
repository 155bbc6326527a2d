' Bands a range by giving its visible rows or columns two cell styles in turn. The orientation in
' StyleInformation picks rows or columns, and hidden lines are dropped before counting. Apply and
' IsApplied both work from that visible list. For JSON, the two cStyle references are ignored and
' carried as strings instead; the strings are filled in just before serializing and turned back
' into styles just after deserializing.
Option Strict Off
Option Explicit On
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
Imports Excel = Microsoft.Office.Interop.Excel

Partial Friend Class cRowColumnStyle
    Inherits StyleBase
    <JsonIgnore>
    Public FirstStyle As cStyle

    ''' <summary>
    ''' JSON form of FirstStyle, set by OnSerializingMethod and read back by OnDeserializedMethod;
    ''' SecondStyleForSerialization works the same way for SecondStyle.
    ''' </summary>
    <JsonProperty("FirstStyle")>
    Private FirstStyleForSerialization As String

    <JsonIgnore>
    Public SecondStyle As cStyle

    <JsonProperty("SecondStyle")>
    Private SecondStyleForSerialization As String


    <OnSerializing()>
    Friend Sub OnSerializingMethod(context As StreamingContext)
        SafelySetStyleNameOnSerialize(FirstStyle, FirstStyleForSerialization)
        SafelySetStyleNameOnSerialize(SecondStyle, SecondStyleForSerialization)
    End Sub

    <OnDeserialized()>
    Friend Sub OnDeserializedMethod(context As StreamingContext)
        SafelyGetStyleOnDeserialize(FirstStyleForSerialization, FirstStyle)
        SafelyGetStyleOnDeserialize(SecondStyleForSerialization, SecondStyle)
    End Sub

    Sub New()
        MyBase.New()
    End Sub

    Public Sub New(vName As String)
        MyBase.New(vName)
    End Sub
    Public Sub New(vName As String, vAccessLevel As Integer)
        MyBase.New(vName, vAccessLevel)
    End Sub

    Public Sub New(ByVal vName As String, ByVal vFirstStyle As cStyle, ByVal vSecondStyle As cStyle, Optional vAccessLevel As Integer = 0)
        MyBase.New(vName, vAccessLevel)
        FirstStyle = vFirstStyle
        SecondStyle = vSecondStyle
    End Sub

    ''' <summary>
    ''' Returns the unhidden rows or columns of range in order. Returns Nothing when none are
    ''' visible or when reading them fails (the error is logged), so callers test for Nothing rather
    ''' than for an empty list.
    ''' </summary>
    Private Function RetrieveVisibleRanges(ByVal range As Excel.Range) As List(Of Excel.Range)
        Dim visibleRanges As List(Of Excel.Range) = Nothing
        Try
            Dim _visibleRanges As New List(Of Excel.Range)
            For i As Integer = 1 To range.Count
                Dim rowColI As Excel.Range = range(i)
                If Not rowColI.Hidden Then
                    _visibleRanges.Add(rowColI)
                End If
            Next

            visibleRanges = If(_visibleRanges.Count <> 0, _visibleRanges, Nothing)

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            visibleRanges = Nothing
        End Try
        Return visibleRanges
    End Function


    ''' <summary>
    ''' The visible rows (or columns) of the range, by the orientation, take the first and the second
    ''' style in turn, starting with the first.
    ''' </summary>
    Public Overrides Sub Apply(ByVal vStyleInformation As StyleInformation)
        Dim vLines As List(Of Excel.Range) = RetrieveVisibleRanges(Lines(vStyleInformation))
        If vLines Is Nothing Then Return
        ' Banding counts visible lines only: with rows 1 to 5 and row 2 hidden, rows 1 and 4 take
        ' FirstStyle, and rows 3 and 5 take SecondStyle. A missing style leaves its lines
        ' untouched.
        For i As Integer = 0 To vLines.Count - 1
            Dim vStyle As cStyle = If(i Mod 2 = 0, FirstStyle, SecondStyle)
            If vStyle IsNot Nothing Then vStyle.Apply(vLines(i))
        Next
    End Sub

    ''' <summary>
    ''' Whether the first visible line has the first style and the second, if any, the second.
    ''' </summary>
    Public Overrides Function IsApplied(ByVal vStyleInformation As StyleInformation) As Boolean
        Dim vLines As List(Of Excel.Range) = RetrieveVisibleRanges(Lines(vStyleInformation))
        ' Only the first two visible lines are checked. With a single visible line or no
        ' SecondStyle, only the first line has to match, but a missing FirstStyle always gives
        ' False.
        If vLines Is Nothing OrElse FirstStyle Is Nothing OrElse Not FirstStyle.IsApplied(vLines(0)) Then Return False
        Return vLines.Count = 1 OrElse SecondStyle Is Nothing OrElse SecondStyle.IsApplied(vLines(1))
    End Function

    ''' <summary>
    ''' The same style with its two cell styles taken by name from vUserSettings.
    ''' </summary>
    Public Overrides Function Copy(ByVal vUserSettings As cUserSettings) As StyleBase
        Return New cRowColumnStyle(Name, StyleNamed(vUserSettings, FirstStyle), StyleNamed(vUserSettings, SecondStyle), AccessLevel)
    End Function

    Private Shared Function Lines(ByVal vStyleInformation As StyleInformation) As Excel.Range
        Return If(vStyleInformation.Orientation = cRowColumnStyleToggle.Orientation.Row, vStyleInformation.Range.Rows, vStyleInformation.Range.Columns)
    End Function
End Class
