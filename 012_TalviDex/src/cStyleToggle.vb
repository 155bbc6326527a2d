' Named toggle over a list of styles. Json.NET writes the styles as their names, and after loading
' the list is rebuilt by looking each name up in the styles of mDOM.UserSettings, which must
' therefore already be loaded.
Imports EvtaTra
Imports EvtaTra.Utilities
Imports DMVBLibB.iEnum
Imports Newtonsoft.Json

Partial Friend Class cStyleToggle
    <JsonProperty("Name")>
    Public Name As String

    <JsonIgnore()>
    Public Styles As cStyles

    <JsonProperty("Styles")>
    Private StylesForSerialization As List(Of String)

    <JsonProperty("AccessLevel")>
    Public AccessLevel As ConstAccessLevel

    <Runtime.Serialization.OnSerializing()>
    Friend Sub OnSerializingMethod(context As Runtime.Serialization.StreamingContext)
        Try
            StylesForSerialization = Styles.GetStyleNames()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    <Runtime.Serialization.OnDeserialized()>
    Friend Sub OnDeserializedMethod(context As Runtime.Serialization.StreamingContext)
        Try
            For Each Item As String In StylesForSerialization
                ' An unknown name gives Nothing from Item, and adding Nothing fails on its name.
                ' So the loop stops at the first unknown name and the error is logged.
                Styles.Add(mDOM.UserSettings.Styles.Item(Item))
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Public Sub New(vName As String, vAccessLevel As ConstAccessLevel)

        Name = vName
        AccessLevel = vAccessLevel
        Class_Initialize_Renamed()
    End Sub

    Public Sub New(vName As String, vAccessLevel As ConstAccessLevel, vStyles As cStyles)

        Name = vName
        ' This constructor keeps the given collection itself rather than creating a new one.
        Styles = vStyles
        AccessLevel = vAccessLevel
    End Sub

    Private Sub Class_Initialize_Renamed()
        Styles = New cStyles
    End Sub
End Class
