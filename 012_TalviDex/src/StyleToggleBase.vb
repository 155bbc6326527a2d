Imports System.Runtime.Serialization
Imports DMVBLibB.iEnum
Imports Newtonsoft.Json
Partial Friend Class StyleToggleBase

    <JsonProperty("Name")> Public Name As String
    <JsonIgnore> Public Styles As New StyleBaseCollection
    ''' <summary>
    ''' Only style names are written. Styles itself is skipped by JSON.
    ''' </summary>
    <JsonProperty("Styles")> Public StylesForSerialization As List(Of String)
    <JsonProperty("AccessLevel")> Public AccessLevel As ConstAccessLevel

    Public Sub New()

    End Sub

    Public Sub New(ByVal vName As String)
        Me.New()
        Name = vName
    End Sub

    Public Sub New(ByVal vName As String, ByVal vAccessLevel As Integer)
        Me.New(vName)
        AccessLevel = CType(vAccessLevel, ConstAccessLevel)
    End Sub

    ''' <summary>
    ''' Rebuilds the name list just before writing. GetStyleNames gives Nothing if reading a name
    ''' fails.
    ''' </summary>
    <OnSerializing()>
    Friend Sub OnSerializingMethod(ByVal context As StreamingContext)
        StylesForSerialization = Styles.GetStyleNames
    End Sub
End Class
