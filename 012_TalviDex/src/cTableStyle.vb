Imports EvtaTra
Imports DMVBLibB.iEnum
Imports Newtonsoft.Json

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

    ''' <summary>
    ''' Each of the five part styles is saved as a name in its string field. The StyleBase helpers
    ''' map between each cStyle field and its string field.
    ''' </summary>
    <Runtime.Serialization.OnSerializing()>
    Friend Sub OnSerializingMethod(context As Runtime.Serialization.StreamingContext)
        SafelySetStyleNameOnSerialize(TopRowStyle, TopRowStyleForSerialization)
        SafelySetStyleNameOnSerialize(BottomRowStyle, BottomRowStyleForSerialization)
        SafelySetStyleNameOnSerialize(LeftColumnStyle, LeftColumnStyleForSerialization)
        SafelySetStyleNameOnSerialize(RightColumnStyle, RightColumnStyleForSerialization)
        SafelySetStyleNameOnSerialize(InteriorStyle, InteriorStyleForSerialization)
    End Sub

    ''' <summary>
    ''' Each part style is rebuilt from its saved name. Every part is read independently of the
    ''' others.
    ''' </summary>
    <Runtime.Serialization.OnDeserialized()>
    Friend Sub OnDeserializedMethod(context As Runtime.Serialization.StreamingContext)
        SafelyGetStyleOnDeserialize(TopRowStyleForSerialization, TopRowStyle)
        SafelyGetStyleOnDeserialize(BottomRowStyleForSerialization, BottomRowStyle)
        SafelyGetStyleOnDeserialize(LeftColumnStyleForSerialization, LeftColumnStyle)
        SafelyGetStyleOnDeserialize(RightColumnStyleForSerialization, RightColumnStyle)
        SafelyGetStyleOnDeserialize(InteriorStyleForSerialization, InteriorStyle)
    End Sub

    ''' <summary>
    ''' Leaves the name, access level and all five part styles unset.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Any part style that is omitted stays Nothing. The access level defaults to 0 and is passed,
    ''' with the name, to StyleBase.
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

    ''' <summary>
    ''' Position of this table style within vTableStyles.Styles, as computed by the StyleBase Index
    ''' method.
    ''' </summary>
    Public Function MyIndex(vTableStyles As StyleBaseCollection) As Integer

        MyIndex = Index(vTableStyles.Styles)
    End Function
End Class
