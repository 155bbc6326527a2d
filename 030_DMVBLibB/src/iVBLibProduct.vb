Imports EvtaTra.Utilities

Partial Public Class iVBLibProduct

    Public gCodeName As String
    Private gSilentCodeName As String
    Private gName As String
    Private gMsgBoxCaption As String
    Private gFixedExpDate As Date
    Private gUpdateInterval As Integer
    Private gOrderID As String
    Private gLicensedTo As String
    Private gDoubleUsers As Boolean
    Private gEntRegistration As Boolean
    Private gHelpFileName As String


    'these will hold the Keys and Hotkey windows list with their appropriate items
    Public HotKeysIF As DMInterfaces.IHotKeyHandler
    Public HotkeyWindows As Collection

    Public Sub LogFlexLinkingEnabled()
        ' The path is sent only when flexible linking is enabled.
        LogFlexibleLinkingSetting("DMFlexLinking", FlexibleLinkingPath(), SettingTools.IsFlexibleLinkingEnabled)
    End Sub

    Public Sub LogFlexLinkingEval(settingValue As String)
        ' Always passes True, so the supplied value is always sent.
        LogFlexibleLinkingSetting("DMFlexConvertPath", settingValue, True)
    End Sub

    ''' <summary>
    ''' Sends a usage log for flexible linking.
    ''' </summary>
    ''' <param name="usageEventName">The name of the event.</param>
    ''' <param name="settingValue">The value to send if usage is enabled.</param>
    ''' <param name="isEnabled">Pass True to, also, send a value if Flexible Linking is enabled. 
    ''' Pass False to send only the event name with a Boolean of false.</param>
    Private Sub LogFlexibleLinkingSetting(usageEventName As String, settingValue As String, isEnabled As Boolean)
        Try
            ' The name and value lists are parallel, so additions must stay paired. When
            ' disabled, they are {"flexibleLinkingEnabled"} and {"False"}. When enabled,
            ' "flexibleLinkingPath" is added with the path.
            Dim propertiesSent As New List(Of String) From {"flexibleLinkingEnabled"}
            Dim propertiesValues As New List(Of String) From {isEnabled.ToString}

            If isEnabled Then
                propertiesSent.Add("flexibleLinkingPath")
                propertiesValues.Add(settingValue)
            End If

            EvtaTra.Utilities.Logger.LogUsage(usageEventName, propertiesSent.ToArray(), propertiesValues.ToArray())
        Catch ex As Exception
            ' Failures are only logged, so usage logging never interrupts the caller.
            Logger.LogError("Error logging flexible linking setting.", ex)
        End Try
    End Sub

    Public Sub SetActiveTemplateName(ByVal vVal As String)
        ' The HKCU value under PresLink is written first, then SetRegistryActiveTemplate is
        ' called.
        DMProductSetRegKeyValue("ActiveTemplate", vVal, False, "PresLink", iWinAPI.HKEY_CURRENT_USER)
        SetRegistryActiveTemplate(vVal)
    End Sub

    Private Function GetDefaultOrFirstColor(vSettingsManager As DMCoiCom.SettingsMgr, vColorMenuSettingName As String, vLastColor As String) As Integer
        Try
            Dim ButtonData As String = Nothing
            vSettingsManager.GetSetting(vColorMenuSettingName, ButtonData)
            ' The stored setting is a fragment of sibling button elements, so it is wrapped in
            ' a root to parse. Any failure, including a setting with no buttons, returns 0.
            Dim buttons As IEnumerable(Of XElement) = XDocument.Parse("<Root>" & ButtonData & "</Root>").Root _
                                                              .Elements("button")
            Dim tags As New List(Of String)
            For Each button As XElement In buttons
                tags.Add(button.Attribute("tag"))
            Next

            ' Keeps vLastColor while it is still one of the menu tags. Otherwise falls back to
            ' the first button's tag.
            Return If(Not tags.Contains(vLastColor), tags.Item(0), vLastColor)
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function


    Private Const gcRegProductKey As String = "SOFTWARE\BelreVo\RalroMex\"

    ''' <summary>
    ''' The folder that flexible linking looks for moved sources in (RalroMex/PresLink).
    ''' </summary>
    Private Function FlexibleLinkingPath() As String
        Return DefaultSettingsConnector.Instance.GetValue(OnlineSettingsConstants.PresLinkRoot, "FlexibleLinkingPath")
    End Function

    ''' <summary>
    ''' Writes a product's value under SOFTWARE\BelreVo\RalroMex\vProduct of the root (vHKey).
    ''' </summary>
    Public Sub DMProductSetRegKeyValue(vValueName As String, vValue As Object, vIsNumber As Boolean, vProduct As String, vHKey As Integer)
        Using key = iRegistry.GetRegistryKeyFromHkey(vHKey).CreateSubKey(gcRegProductKey & vProduct)
            key.SetValue(vValueName, vValue, If(vIsNumber, Microsoft.Win32.RegistryValueKind.DWord, Microsoft.Win32.RegistryValueKind.String))
        End Using
    End Sub

    ''' <summary>
    ''' A product's value under SOFTWARE\BelreVo\RalroMex\vProduct of the root (vHKey), Nothing
    ''' when there is none. vIsNumber: the value is read as a number.
    ''' </summary>
    Public Function DMProductGetRegKeyValue(vValueName As String, Optional vIsNumber As Boolean = False, Optional vProduct As String = "", Optional vHKey As Integer = 0) As Object
        Dim value As Object = Nothing
        If Not DMProductRegKeyValueExists(vValueName, value, vIsNumber, vProduct, vHKey) Then Return Nothing
        Return value
    End Function

    ''' <summary>
    ''' The product's value as text, "" when there is none.
    ''' </summary>
    Public Function DMProductGetRegKeyValueStr(vValueName As String, Optional vIsNumber As Boolean = False, Optional vProduct As String = "", Optional vHKey As Integer = 0) As String
        Return CStr(If(DMProductGetRegKeyValue(vValueName, vIsNumber, vProduct, vHKey), ""))
    End Function

    ''' <summary>
    ''' Whether the product's value is there; rValue gets it. No product ("") is this product's own
    ''' (its code name), no root (0) the current user's.
    ''' </summary>
    Public Function DMProductRegKeyValueExists(vValueName As String, ByRef rValue As Object, Optional vIsNumber As Boolean = False, Optional vProduct As String = "", Optional vHKey As Integer = 0) As Boolean
        If vProduct = "" Then vProduct = gCodeName
        Dim root = iRegistry.GetRegistryKeyFromHkey(If(vHKey = 0, iWinAPI.HKEY_CURRENT_USER, vHKey))
        If root Is Nothing Then Return False
        Using key = root.OpenSubKey(gcRegProductKey & vProduct)
            Dim value As Object = key?.GetValue(vValueName)
            If value Is Nothing Then Return False
            rValue = If(vIsNumber, CObj(CInt(value)), value)
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Whether the library's events are on (iDMState turns them off while it works).
    ''' </summary>
    Public Function EventsOn(Optional vProduct As String = "") As Boolean
        Return mDOM.GlobalEventsOn
    End Function

    Public Sub EnableEvents(vOn As Boolean, Optional vProduct As String = "")
        mDOM.GlobalEventsOn = vOn
    End Sub

    ''' <summary>
    ''' Keeps the active template in the user's PresLink settings too, where the other Office
    ''' applications read it.
    ''' </summary>
    Private Sub SetRegistryActiveTemplate(vVal As String)
        DefaultSettingsConnector.Instance.SetValue(OnlineSettingsConstants.PresLinkRoot, "ActiveTemplate", vVal)
    End Sub

    ''' <summary>
    ''' The name of the active PresLink template (SetActiveTemplateName), "" when none was set.
    ''' </summary>
    Public Function ActiveTemplateName() As String
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(gcRegProductKey & "PresLink")
            Return CStr(If(key?.GetValue("ActiveTemplate"), ""))
        End Using
    End Function
End Class
