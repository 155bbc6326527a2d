' Holds the library's public entry point: helper objects made on first use and kept by accessor
' functions, and the hot key controller that products call. Each hot key method builds its own
' HotkeyCollection. HotKeyMappings reads a shared cache filled from HotkeyData, and products are
' kept in mDOM.VBLibProducts, which Subscribe and RemoveProduct edit by code name. Once a saved
' change is made, RefreshHotKeyMappings must run so the cache does not keep the old mappings;
' RemoveHotKey and ReloadHotKeyEngine both call it. iRibMenu and iRibCtrl turn a late-bound
' command bar and its controls into ribbon button XML, and they must be loaded before ToXML is
' called.
Imports DMUtilities.DMUtilities
Imports DMUtilities.StringUtilities
Imports EvtaTra.Utilities
Imports EvtaTra
Imports OnlineComponentsAPI
Imports Newtonsoft.Json
Imports BelreVo.Interop.CustomDialogBox

Partial Public Class iVBLibPublic
    Inherits EvtaTra.DisposableBase
    Implements DMInterfaces.IHotKeyController
    ''' <summary>
    ''' The cache for the accessor functions below. Each field stays Nothing until its accessor
    ''' first runs. A vNew call puts a new object in the field, but callers that already hold the
    ''' old object keep using it.
    ''' </summary>
    Dim gApp As iApp
    Dim gConst As iVBLibConst
    Dim gConst2 As iVBLibConst2
    Dim gDate As iDate
    Dim gKey As iKey
    Dim gKeyCollection As iKeyCollection
    Dim gHotKeyMacro As HotkeyModel
    Dim gDate2 As iDate2
    Dim gDocProp As iDocProp
    Dim gEncrypt As iEncrypt
    Dim gEncrypt2 As iEncrypt2
    Dim gEnum As iEnum
    Dim gFile As iFile
    Dim gGUID As iGUID
    Dim gHotKeys As iHotKeys
    Dim gHTTP As iHTTP
    Dim gIntl As iIntl
    Dim gProduct As iVBLibProduct
    Dim gProduct2 As iVBLibProduct2
    Dim gRegistry As iRegistry
    Dim gScreen As iScreen
    Dim gSort As iSort
    Dim gSort2 As iSort2
    Dim gStdUnits As iStdUnits
    Dim gString As iString
    Dim gString2 As iString2
    Dim gWinAPI As iWinAPI
    Dim gWinEnum As iWinEnum
    Dim gXML As iXML
    Dim gRibCtrl As iRibCtrl
    Dim gRibMenu As iRibMenu
    ''' <summary>
    ''' Shared by every instance. It stays Nothing until HotKeyMappings is first read or
    ''' RefreshHotKeyMappings runs, and a refresh swaps in a new dictionary rather than changing the
    ''' old one.
    ''' </summary>
    Private Shared _hotkeyMappings As Dictionary(Of String, String)

    Public Function FDSGeneric(ByRef rArgs As Object) As Boolean
    End Function

    Public Function AddHotkey(actionId As String, permanentName As String, friendlyName As String, keyCombo As String, category As String, productName As String, comments As String, shouldSaveToXml As Boolean) As Boolean _
        Implements DMInterfaces.IHotKeyController.AddHotkey
        Try
            ' Only logs a warning. Nothing is assigned to the result, so callers get the Boolean
            ' default, False.
            Logger.LogWarning("Not Implemented")
        Catch ex As Exception

        End Try
    End Function

    Public Function GetHotKeyStringByApplication(productName As String) As String() _
        Implements DMInterfaces.IHotKeyController.GetHotKeyStringByApplication
        Try
            Dim hotKeyCollection = New HotkeyCollection()
            ' A Nothing result ends the method with Nothing. An empty collection gives a
            ' zero-length array, because the bound Count - 1 is -1.
            Dim hotKeys As Collection = hotKeyCollection.GetHotkeysByApplication(productName)
            If hotKeys Is Nothing Then Return Nothing
            Dim hotKeysStringArray(hotKeys.Count - 1) As String
            Dim hotKeyMacro As HotkeyModel
            For hk As Long = 0 To hotKeys.Count - 1
                ' A VB Collection is indexed from 1 and the array from 0, so item hk + 1 goes into
                ' slot hk.
                hotKeyMacro = CType(hotKeys(CInt(hk + 1)), HotkeyModel)
                Dim key As iKey = iHotKeys(False).GetKeys.GetKey(hotKeyMacro.HotKey)
                ' An entry with ActionID "Save" and HotKey "Ctrl+S" becomes "Save: Ctrl+S | "
                ' followed by the key's KeyValue. Any exception here, such as a key that is not
                ' found, is caught below and the whole call returns Nothing.
                hotKeysStringArray(hk) = hotKeyMacro.ActionID & ": " & hotKeyMacro.HotKey & " | " & CStr(key.KeyValue)
            Next
            Return hotKeysStringArray
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function AreHotKeysDisabled() As Boolean
        Try
            ' If the flag cannot be read, False is returned, so hot keys count as enabled.
            Return mDOM.DisableHotkeys
        Catch ex As Exception
            Logger.LogWarning("Could not get mDOM.DisableHotkeys: ", ex)
            Return False
        End Try
    End Function

    Protected Overrides Sub OnDispose()

    End Sub

    Public Shared ReadOnly Property HotKeyMappings() As Dictionary(Of String, String)
        Get
            ' Loaded on first read. Later reads get the same dictionary until
            ' RefreshHotKeyMappings replaces it.
            If _hotkeyMappings Is Nothing Then
                RefreshHotKeyMappings()
            End If
            Return _hotkeyMappings
        End Get
    End Property

    ''' <summary>
    ''' Filled only through iFileLocations below.
    ''' </summary>
    Dim gFileLocations As iFileLocations

    ' The library's parts, each made on first use (or anew when asked with vNew) and kept.
    Public Function iXML(Optional vNew As Boolean = False) As iXML
        If vNew OrElse gXML Is Nothing Then gXML = New iXML
        Return gXML
    End Function

    Public Function iString(Optional vNew As Boolean = False) As iString
        If vNew OrElse gString Is Nothing Then gString = New iString
        Return gString
    End Function

    Public Function iConst(Optional vNew As Boolean = False) As iVBLibConst
        If vNew OrElse gConst Is Nothing Then gConst = New iVBLibConst
        Return gConst
    End Function

    Public Function iConst2(Optional vNew As Boolean = False) As iVBLibConst2
        If vNew OrElse gConst2 Is Nothing Then gConst2 = New iVBLibConst2
        Return gConst2
    End Function

    Public Function iProduct(Optional vNew As Boolean = False) As iVBLibProduct
        If vNew OrElse gProduct Is Nothing Then gProduct = New iVBLibProduct
        Return gProduct
    End Function

    Public Function iFile(Optional vNew As Boolean = False) As iFile
        If vNew OrElse gFile Is Nothing Then gFile = New iFile
        Return gFile
    End Function

    Public Function iFileLocations(Optional vNew As Boolean = False) As iFileLocations
        If vNew OrElse gFileLocations Is Nothing Then gFileLocations = New iFileLocations
        Return gFileLocations
    End Function

    Public Function iHotKeys(Optional vNew As Boolean = False) As iHotKeys
        If vNew OrElse gHotKeys Is Nothing Then gHotKeys = New iHotKeys
        Return gHotKeys
    End Function

    Public Function iStdUnits(Optional vNew As Boolean = False) As iStdUnits
        If vNew OrElse gStdUnits Is Nothing Then gStdUnits = New iStdUnits
        Return gStdUnits
    End Function

    Public Function iWinEnum(Optional vNew As Boolean = False) As iWinEnum
        If vNew OrElse gWinEnum Is Nothing Then gWinEnum = New iWinEnum
        Return gWinEnum
    End Function

    Public Function iSort(Optional vNew As Boolean = False) As iSort
        If vNew OrElse gSort Is Nothing Then gSort = New iSort
        Return gSort
    End Function

    ''' <summary>The library's public switches (DMEventsOn): this object itself.</summary>
    Public Function iPublic() As iVBLibPublic
        ' Gives back the same object, so DMEventsOn is reached through the same accessor pattern
        ' as the other parts.
        Return Me
    End Function

    ''' <summary>Whether the program's own event handlers run (the library's global events flag).</summary>
    Public Property DMEventsOn As Boolean
        Get
            ' The flag lives in mDOM, so every instance reads and writes one shared value.
            Return mDOM.GlobalEventsOn
        End Get
        Set(value As Boolean)
            mDOM.GlobalEventsOn = value
        End Set
    End Property

    Public Function iScreen(Optional vNew As Boolean = False) As iScreen
        If vNew OrElse gScreen Is Nothing Then gScreen = New iScreen
        Return gScreen
    End Function

    Public Function iIntl(Optional vNew As Boolean = False) As iIntl
        If vNew OrElse gIntl Is Nothing Then gIntl = New iIntl
        Return gIntl
    End Function

    Public Function iWinAPI(Optional vNew As Boolean = False) As iWinAPI
        If vNew OrElse gWinAPI Is Nothing Then gWinAPI = New iWinAPI
        Return gWinAPI
    End Function

    Public Function iEncrypt2(Optional vNew As Boolean = False) As iEncrypt2
        If vNew OrElse gEncrypt2 Is Nothing Then gEncrypt2 = New iEncrypt2
        Return gEncrypt2
    End Function

    Public Function iDate2(Optional vNew As Boolean = False) As iDate2
        If vNew OrElse gDate2 Is Nothing Then gDate2 = New iDate2
        Return gDate2
    End Function

    ''' <summary>
    ''' Reads the hot key mappings of the user's region again.
    ''' </summary>
    Public Shared Sub RefreshHotKeyMappings()
        ' Replaces the whole cache. Any caller still holding the old dictionary keeps the old
        ' values.
        _hotkeyMappings = HotkeyData.Mappings
    End Sub

    ''' <summary>
    ''' Makes the hot keys take the saved mappings and key definitions anew.
    ''' </summary>
    Public Shared Sub ReloadHotKeyEngine()
        ' The cache is refreshed before the key collection is asked to InitKeys. If mDOM has no
        ' key collection yet, only the cache is refreshed.
        RefreshHotKeyMappings()
        mDOM.gKeyCollection?.InitKeys()
    End Sub

    ''' <summary>
    ''' Registers a product's hot key handler under its code name, which it returns.
    ''' </summary>
    Public Function Subscribe(productCodeName As String, friendlyName As String, handler As DMInterfaces.IHotKeyHandler, hWnd As Integer) As String _
        Implements DMInterfaces.IHotKeyController.Subscribe
        Try
            ' The registry is created on first use.
            If mDOM.VBLibProducts Is Nothing Then mDOM.VBLibProducts = New Collection
            ' A product that subscribes again replaces its earlier entry, because Collection.Add
            ' throws when the key is already there. Collection keys ignore case, so "ABC" and
            ' "abc" are the same product.
            If mDOM.VBLibProducts.Contains(productCodeName) Then mDOM.VBLibProducts.Remove(productCodeName)
            ' The new entry starts with the calling window as its only hot key window.
            Dim product As New iVBLibProduct With {.gCodeName = productCodeName, .HotKeysIF = handler, .HotkeyWindows = New Collection}
            product.HotkeyWindows.Add(hWnd)
            mDOM.VBLibProducts.Add(product, productCodeName)
            Logger.LogInfo($"{friendlyName} subscribed to the hot keys as {productCodeName}")
            Return productCodeName
        Catch ex As Exception
            Logger.LogError(ex)
            ' An empty string tells the caller the subscription failed; on success the code name
            ' itself is returned.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Forgets the product registered under its code name (nothing happens when none is).
    ''' </summary>
    Public Sub RemoveProduct(productCodeName As String)
        ' Does nothing if no product was ever registered or the name is unknown.
        If mDOM.VBLibProducts IsNot Nothing AndAlso mDOM.VBLibProducts.Contains(productCodeName) Then mDOM.VBLibProducts.Remove(productCodeName)
    End Sub

    ''' <summary>
    ''' Marks the hot key deleted; with shouldSaveToXml the change is saved to the user's mappings.
    ''' </summary>
    Public Function RemoveHotKey(hotkeyName As String, shouldSaveToXml As Boolean) As Boolean _
        Implements DMInterfaces.IHotKeyController.RemoveHotKey
        Try
            Dim hotkeys As New HotkeyCollection()
            ' False when the name is not in the collection or the collection refuses to remove it.
            ' Nothing is saved in either case.
            If Not hotkeys.ContainsKey(hotkeyName) OrElse Not hotkeys.RemoveHotkey(hotkeyName) Then Return False
            If shouldSaveToXml Then
                HotkeyData.SaveChangedMappings(hotkeys)
                ' The cache is read again after the save, so HotKeyMappings does not keep the
                ' removed key.
                RefreshHotKeyMappings()
            End If
            Return True
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    Public Sub SaveMacroCollectionToXml(fileFullName As String) Implements DMInterfaces.IHotKeyController.SaveMacroCollectionToXml
        fHotKeyManager.SaveHotkeysXML(fileFullName)
    End Sub

    ''' <summary>
    ''' The hot key manager, owned by the given window.
    ''' </summary>
    Public Sub ShowHotKeyManager(parentWindowHandle As Object) Implements DMInterfaces.IHotKeyController.ShowHotKeyManager
        Try
            Dim manager As New fHotKeyManager()
            If parentWindowHandle IsNot Nothing Then
                Dim helper As New System.Windows.Interop.WindowInteropHelper(manager)
                ' Makes the given Win32 window the owner of the WPF dialog. The handle must
                ' convert to a number, otherwise the exception is logged and no dialog is shown.
                helper.Owner = New IntPtr(CLng(parentWindowHandle))
            End If
            ' Modal: this call does not return until the manager is closed.
            manager.ShowDialog()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The print view of the hot keys: a list of each key and its action in the user's settings
    ''' folder (HotKeys.txt), opened with the program that shows text files.
    ''' </summary>
    Public Shared Sub DisplayHotKeyPrint()
        Try
            ' Deleted keys are left out, and the rest are sorted by friendly name. Each line is
            ' the key, a tab, then the name, for example "Ctrl+S", a tab, "Save".
            Dim lines = From lHotkey In New HotkeyCollection().Values
                        Where Not lHotkey.IsDeleted
                        Order By lHotkey.FriendlyName
                        Select lHotkey.HotKey & vbTab & lHotkey.FriendlyName
            Dim printFile = IO.Path.Combine(mDOM.oFileLocations.SettingsPath(False), "HotKeys.txt")
            ' Overwrites the HotKeys.txt written by any earlier call.
            IO.File.WriteAllLines(printFile, lines)
            ' Opens the file with the program the shell associates with .txt files.
            Process.Start(printFile)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub
End Class

Partial Public Class iRibCtrl
    ''' <summary>
    ''' Set by LoadFromOfficeControl. gColorSwatch is not set there, so it stays Nothing, and
    ''' Nothing compares equal to "" in the tests in ToXML.
    ''' </summary>
    Private gActionID As String
    Private gParameter As String
    Private gCaption As String
    Private gColorSwatch As String
    Private gBeginGroup As Boolean

    ''' <summary>
    ''' Builds a template with %L, %T, %C and %A placeholders, then swaps each one for the Quoted
    ''' field. A placeholder that was never added to the template makes its Replace call do nothing.
    ''' </summary>
    Public Function ToXML() As String
        Dim template As String
        ' When BeginGroup is false the template is still Nothing here. VB string + treats Nothing
        ' as "", so the button is still built.
        If Me.gBeginGroup = True Then
            template = "<menuSeparator />"
        End If
        template = template + "<button label=%L"
        If Me.gParameter <> "" Then
            template = template + " tag=%T"
        End If
        If Me.gColorSwatch <> "" Then
            template = template + " colorswatch=%C"
        End If
        template = template + ">" + "<Actions><Action ActionID=%A /></Actions></button>"
        template = Replace(template, "%L", Quoted(Me.gCaption))
        template = Replace(template, "%A", Quoted(Me.gActionID))
        template = Replace(template, "%T", Quoted(Me.gParameter))
        template = Replace(template, "%C", Quoted(Me.gColorSwatch))
        ToXML = template
    End Function

    Public ReadOnly Property Caption() As String
        Get
            Caption = Me.gCaption
        End Get
    End Property
    Public ReadOnly Property Parameter() As String
        Get
            Parameter = Me.gParameter
        End Get
    End Property

    ''' <summary>
    ''' Takes a command bar control's caption, parameter, macro and group start.
    ''' </summary>
    Public Sub LoadFromOfficeControl(vControl As Object)
        ' Late-bound: vControl must expose Caption, Parameter, OnAction and BeginGroup, otherwise
        ' the call throws.
        gCaption = CStr(vControl.Caption)
        gParameter = CStr(vControl.Parameter)
        gActionID = CStr(vControl.OnAction)
        gBeginGroup = CBool(vControl.BeginGroup)
    End Sub
End Class

''' <summary>
''' A menu made from a command bar's controls. Its XML is the controls' buttons placed one after
''' another, with no enclosing element.
''' </summary>
Public Class iRibMenu
    Private gControls As Collection
    Public ReadOnly Property Controls() As Collection
        Get
            Controls = Me.gControls
        End Get
    End Property

    Public Function ToXML() As String
        Dim aControl As iRibCtrl
        Dim template As String
        template = ""
        ' Before LoadFromCommandBar has run there are no controls, and the result is "".
        If Me.gControls IsNot Nothing Then
            For Each aControl In Me.Controls
                template = template & aControl.ToXML
            Next
        End If
        ToXML = template
    End Function

    Public Sub LoadFromCommandBar(vBar As Object)
        ' Loading replaces any controls from an earlier load. The controls keep the command bar's
        ' order, which ToXML also follows.
        Me.gControls = New Collection

        Dim aMember As Object
        Dim aControl As iRibCtrl

        If vBar.Controls.Count <> 0 Then
            For Each aMember In vBar.Controls
                aControl = New iRibCtrl
                aControl.LoadFromOfficeControl(aMember)
                Me.gControls.Add(aControl)
            Next
        End If
    End Sub
End Class
