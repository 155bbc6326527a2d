' Holds fill options for Newtonsoft.Json, storing the Style object only by its friendly name and
' resolving it back against the user's styles after loading.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
Public Class SmartFillModel
    <JsonIgnore> Public Style As cStyle
    <JsonProperty("Style")> Private StyleForSerialization As String
    <JsonProperty("Across")> Public Across As Boolean
    <JsonProperty("Spacing")> Public Spacing As Integer
    <JsonProperty("Show")> Public Show As Boolean
    <JsonProperty("StartDate")> Public StartDate As Date
    <JsonProperty("EndDate")> Public EndDate As Date
    <JsonProperty("DateUnit")> Public DateUnit As String
    <JsonProperty("DateAvailable")> Public DateAvailable As Boolean
    <JsonProperty("StartValue")> Public StartValue As Integer
    <JsonProperty("EndValue")> Public EndValue As Integer
    <JsonProperty("Interval")> Public Interval As Integer
    <JsonProperty("Type")> Public Type As Integer

    <OnSerializing()>
    Friend Sub OnSerializingMethod(ByVal context As StreamingContext)
        ' When Style is Nothing, the name field keeps whatever value it had, such as the one read
        ' at load time.
        StyleBase.SafelySetStyleNameOnSerialize(Style, StyleForSerialization)
    End Sub
    <OnDeserialized()>
    Friend Sub OnDeserializedMethod(ByVal context As StreamingContext)
        ' A missing "Style" key leaves Style as it is; otherwise the style is looked up by name in
        ' UserSettings.Styles.
        StyleBase.SafelyGetStyleOnDeserialize(StyleForSerialization, Style)
    End Sub
End Class
