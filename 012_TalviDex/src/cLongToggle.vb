Imports EvtaTra
Imports EvtaTra.Utilities
Imports DMVBLibB.iEnum
Imports Newtonsoft.Json

Partial Friend Class cLongToggle
    <JsonProperty("Name")>
    Public Name As String

    <JsonProperty("Settings")>
    Private SettingsForSerialization As List(Of Integer)

    <JsonIgnore()>
    Public Settings As DMVBLibB.iCollection

    <JsonProperty("LookFors")>
    Private LookForsForSerialization As List(Of Integer)

    <JsonIgnore()>
    Public LookFors As DMVBLibB.iCollection

    <JsonProperty("AccessLevel")>
    Public AccessLevel As ConstAccessLevel

    <Runtime.Serialization.OnSerializing()>
    Friend Sub OnSerializingMethod(context As Runtime.Serialization.StreamingContext)
        Try
            ' Only items that are Integers reach the JSON; any other item is dropped.
            SettingsForSerialization = Settings.OfType(Of Integer)().ToList()
            LookForsForSerialization = LookFors.OfType(Of Integer)().ToList()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    <Runtime.Serialization.OnDeserialized()>
    Friend Sub OnDeserializedMethod(context As Runtime.Serialization.StreamingContext)
        Try
            ' The constructor has already created both collections. One Try covers both loops, so
            ' if the Settings list is missing or fails, LookFors is not restored.
            For Each settingKey As Integer In SettingsForSerialization
                Settings.Add(settingKey)
            Next

            For Each lookForKey As Integer In LookForsForSerialization
                LookFors.Add(lookForKey)
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Initialize_Renamed()
        Settings = New DMVBLibB.iCollection
        LookFors = New DMVBLibB.iCollection
    End Sub
End Class
