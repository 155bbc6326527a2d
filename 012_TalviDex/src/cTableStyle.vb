' Table style made of up to five cStyle parts: top row, bottom row, left column, right column and
' interior. Json.NET stores each part as a name string beside it, filled before writing and turned
' back into a style after reading through helper calls. Apply lays the parts over a table range,
' IsApplied checks the two row styles, and Copy rebuilds the table style against another settings
' object's styles.
Imports EvtaTra
Imports DMVBLibB.iEnum
Imports Newtonsoft.Json
Imports Excel = Microsoft.Office.Interop.Excel

Partial Friend Class cTableStyle
    Inherits StyleBase

    <JsonIgnore()>
    Public TopRowStyle As cStyle

    <JsonProperty("TopRowStyle")>
    Private TopRowStyleForSerialization As String

    <JsonIgnore()>
    Public BottomRowStyle As cStyle

    <JsonProperty("BottomRowStyle")>
    Private BottomRowStyleForSerialization As String

    <JsonIgnore()>
    Public LeftColumnStyle As cStyle

    <JsonProperty("LeftColumnStyle")>
    Private LeftColumnStyleForSerialization As String

    <JsonIgnore()>
    Public RightColumnStyle As cStyle

    <JsonProperty("RightColumnStyle")>
    Private RightColumnStyleForSerialization As String

    <JsonIgnore()>
    Public InteriorStyle As cStyle

    <JsonProperty("InteriorStyle")>
    Private InteriorStyleForSerialization As String

    <Runtime.Serialization.OnSerializing()>
    Friend Sub OnSerializingMethod(context As Runtime.Serialization.StreamingContext)
        SafelySetStyleNameOnSerialize(TopRowStyle, TopRowStyleForSerialization)
        SafelySetStyleNameOnSerialize(BottomRowStyle, BottomRowStyleForSerialization)
        SafelySetStyleNameOnSerialize(LeftColumnStyle, LeftColumnStyleForSerialization)
        SafelySetStyleNameOnSerialize(RightColumnStyle, RightColumnStyleForSerialization)
        SafelySetStyleNameOnSerialize(InteriorStyle, InteriorStyleForSerialization)
    End Sub

    <Runtime.Serialization.OnDeserialized()>
    Friend Sub OnDeserializedMethod(context As Runtime.Serialization.StreamingContext)
        ' Runs after Json.NET has filled the five name fields, so the helpers have the saved names
        ' to work from.
        SafelyGetStyleOnDeserialize(TopRowStyleForSerialization, TopRowStyle)
        SafelyGetStyleOnDeserialize(BottomRowStyleForSerialization, BottomRowStyle)
        SafelyGetStyleOnDeserialize(LeftColumnStyleForSerialization, LeftColumnStyle)
        SafelyGetStyleOnDeserialize(RightColumnStyleForSerialization, RightColumnStyle)
        SafelyGetStyleOnDeserialize(InteriorStyleForSerialization, InteriorStyle)
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Parts default to Nothing, which Apply and IsApplied treat as no style for that part.
    ''' </summary>
    Public Sub New(vName As String,
                   Optional ByVal vTopRowStyle As cStyle = Nothing,
                   Optional ByVal vBottomRowStyle As cStyle = Nothing,
                   Optional ByVal vLeftColumnStyle As cStyle = Nothing,
                   Optional ByVal vRightColumnStyle As cStyle = Nothing,
                   Optional ByVal vInteriorStyle As cStyle = Nothing,
                   Optional vAccessLevel As Integer = 0)

        MyBase.New(vName, vAccessLevel)

        TopRowStyle = vTopRowStyle
        BottomRowStyle = vBottomRowStyle
        LeftColumnStyle = vLeftColumnStyle
        RightColumnStyle = vRightColumnStyle
        InteriorStyle = vInteriorStyle
    End Sub

    Public Function MyIndex(vTableStyles As StyleBaseCollection) As Integer

        MyIndex = Index(vTableStyles.Styles)
    End Function

    ''' <summary>
    ''' The table's inside takes the interior style, then its left and right columns and its top and
    ''' bottom rows take theirs; a part without a style keeps its formats.
    ''' </summary>
    Public Overrides Sub Apply(ByVal vStyleInformation As StyleInformation)
        ' Parts are applied in this order so that later ones win where they overlap. The corner
        ' cells end up with the top or bottom row style over the column styles, for every part
        ' that is not transparent.
        Dim vTable As Excel.Range = vStyleInformation.Range
        Dim vRows As Integer = vTable.Rows.Count, vColumns As Integer = vTable.Columns.Count
        ' The interior is the block inside the outer rows and columns, relative to the table. For
        ' a 5-row by 4-column table that is rows 2 to 4, columns 2 to 3. A table with two or fewer
        ' rows or columns has no interior.
        If InteriorStyle IsNot Nothing AndAlso vRows > 2 AndAlso vColumns > 2 Then InteriorStyle.Apply(vTable.Range(vTable.Cells(2, 2), vTable.Cells(vRows - 1, vColumns - 1)))
        If LeftColumnStyle IsNot Nothing Then LeftColumnStyle.Apply(vTable.Columns(1))
        If RightColumnStyle IsNot Nothing Then RightColumnStyle.Apply(vTable.Columns(vColumns))
        If TopRowStyle IsNot Nothing Then TopRowStyle.Apply(vTable.Rows(1))
        ' In a one-row table, Rows(1) and Rows(vRows) are the same row, so the bottom row style is
        ' the one left.
        If BottomRowStyle IsNot Nothing Then BottomRowStyle.Apply(vTable.Rows(vRows))
    End Sub

    ''' <summary>
    ''' Whether the top row and the bottom row have their styles (those that are set).
    ''' </summary>
    Public Overrides Function IsApplied(ByVal vStyleInformation As StyleInformation) As Boolean
        Dim vTable As Excel.Range = vStyleInformation.Range
        ' cStyle.IsApplied reads the row's first cell, the left corner, which Apply gave the row
        ' style last.
        If TopRowStyle IsNot Nothing AndAlso Not TopRowStyle.IsApplied(vTable.Rows(1)) Then Return False
        If BottomRowStyle IsNot Nothing AndAlso Not BottomRowStyle.IsApplied(vTable.Rows(vTable.Rows.Count)) Then Return False
        ' With neither row style set, the table style never reports as applied.
        Return TopRowStyle IsNot Nothing OrElse BottomRowStyle IsNot Nothing
    End Function

    ''' <summary>
    ''' The same table style with its part styles taken by name from vUserSettings.
    ''' </summary>
    Public Overrides Function Copy(ByVal vUserSettings As cUserSettings) As StyleBase
        Return New cTableStyle(Name, StyleNamed(vUserSettings, TopRowStyle), StyleNamed(vUserSettings, BottomRowStyle), StyleNamed(vUserSettings, LeftColumnStyle),
                               StyleNamed(vUserSettings, RightColumnStyle), StyleNamed(vUserSettings, InteriorStyle), AccessLevel)
    End Function
End Class
