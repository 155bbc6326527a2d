' Base for named styles with an access level: subclasses decide whether a style is already on a
' range and how to apply and copy it. Shared helpers turn a cStyle into its name for serialization
' and look it up again through UserSettings.Styles.
Imports Newtonsoft.Json
Partial Friend MustInherit Class StyleBase
    <JsonProperty("Name")> Public Name As String
    <JsonProperty("AccessLevel")> Public AccessLevel As Integer

    Public MustOverride Function IsApplied(ByVal vStyleInformation As StyleInformation) As Boolean
    Public MustOverride Sub Apply(ByVal vStyleInformation As StyleInformation)
    Public MustOverride Function Copy(ByVal vUserSettings As cUserSettings) As StyleBase

    Public Sub New()

    End Sub

    Public Sub New(ByVal vName As String)
        Name = vName
    End Sub

    Public Sub New(ByVal vName As String, ByVal vAccessLevel As Integer)
        Name = vName
        AccessLevel = vAccessLevel
    End Sub

    Public Shared Sub SafelySetStyleNameOnSerialize(ByVal vStyle As cStyle, ByRef rStyleName As String)
        ' Leaves rStyleName unchanged when there is no style, so a previously loaded name
        ' survives.
        If vStyle IsNot Nothing Then
            rStyleName = vStyle.FriendlyName
        End If
    End Sub
    Public Shared Sub SafelyGetStyleOnDeserialize(ByVal vStyleName As String, ByRef vStyle As cStyle)
        ' The lookup is skipped, and vStyle left unchanged, when no name was read.
        If vStyleName IsNot Nothing Then
            vStyle = UserSettings.Styles.Item(vStyleName)
        End If
    End Sub


    ''' <summary>
    ''' The 1-based position of this style in the collection, 0 when it is not there.
    ''' </summary>
    Public Function Index(ByVal vStyles As Collection) As Integer
        For i As Integer = 1 To vStyles.Count
            ' Matches by reference, so a separate style object with the same name gives 0.
            If vStyles(i) Is Me Then Return i
        Next i
        Return 0
    End Function

    ''' <summary>
    ''' The style of vUserSettings with the same name as vStyle, Nothing for Nothing.
    ''' </summary>
    Protected Shared Function StyleNamed(ByVal vUserSettings As cUserSettings, ByVal vStyle As cStyle) As cStyle
        If vStyle Is Nothing Then Return Nothing
        Return vUserSettings.Styles.Item(vStyle.FriendlyName)
    End Function
End Class
