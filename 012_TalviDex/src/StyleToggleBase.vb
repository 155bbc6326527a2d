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
    ''' A toggle that takes over the old toggle's name and access level with the given styles.
    ''' </summary>
    Public Sub New(ByVal vStyles As StyleBaseCollection, ByVal vOldToggle As StyleToggleBase)
        Me.New(vOldToggle.Name, vOldToggle.AccessLevel)
        Styles = vStyles
    End Sub

    ''' <summary>
    ''' Rebuilds the name list just before writing. GetStyleNames gives Nothing if reading a name
    ''' fails.
    ''' </summary>
    <OnSerializing()>
    Friend Sub OnSerializingMethod(ByVal context As StreamingContext)
        StylesForSerialization = Styles.GetStyleNames
    End Sub

    ''' <summary>
    ''' Applies the toggle's style at vStyleInformation.ToggleIndex (1-based) or, when there is no
    ''' such index, the style after the one the range has now (the first after the last or none).
    ''' </summary>
    Public Sub Apply(ByVal vStyleInformation As StyleInformation)
        If Styles.Count = 0 Then Return
        Dim vIndex As Integer = vStyleInformation.ToggleIndex
        If vIndex < 1 OrElse vIndex > Styles.Count Then
            vIndex = 1
            For i As Integer = 1 To Styles.Count
                If Styles.Item(i).IsApplied(vStyleInformation) Then
                    vIndex = (i Mod Styles.Count) + 1
                    Exit For
                End If
            Next i
        End If
        Styles.Item(vIndex).Apply(vStyleInformation)
    End Sub
End Class
