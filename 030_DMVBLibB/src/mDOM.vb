Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities
Imports DMVBLibB_NET

#Region "Module"
Public Module mDOM
' Creates object variables that can be accessed and used by any procedure in any module in
'   the Excel application
' Should be set by product Add-ins and global HotKey Add-in
Public gKeyCollection As iKeyCollection
Public HotKeysProduct As iVBLibProduct

' Created to improve performance at deployments and reports.

Public oDocProp As iDocProp
Public oEncrypt As iEncrypt
Public oFile As New iFile
Public oGUID As iGUID
Public oHTTP As iHTTP
Public oRegistry As iRegistry
Public oScreen As iScreen
Public oSort As iSort
Public oString As New iString
Public oWinAPI As iWinAPI
Public oXML As New iXML
Public oStdUnits As iStdUnits

Public oFileLocations As New iFileLocations
Public oDate As iDate
Public oSort2 As iSort2
Public oString2 As iString2
Public oDate2 As New iDate2

Public oRibCtrl As iRibCtrl
Public oRibMenu As iRibMenu

Public VBLibProducts As Collection

Public bCancel As Boolean
Public bMadeLogFileEntry As Boolean
Public gKeyMacrosFilePath As String
Public bRespond As Boolean
Public DMInitDone As Boolean
Public VBLibLoaded As Boolean
Public HotKeysLoaded As Boolean
Public HKMgrHook As IntPtr ' Handle to the KeyboardMgr hook (so HKMgr can unhook when VBLib goes away)
Public HKMgrHWnd As Integer

''' <summary>
''' Always returns False; nothing outside this function can switch it.
''' </summary>
Public Function DebugMode() As Boolean
    
    Dim bDebugMode As Boolean
    bDebugMode = False
    
    DebugMode = bDebugMode

End Function

#Region "                           DMVBLibB Support Functions"
''' <summary>
''' Always returns True and sets rFlag to True, whatever its value on entry.
''' </summary>
Private Function Test(ByRef rFlag As Boolean) As Boolean
    
    Test = True
    rFlag = True
    
End Function

''' <summary>
''' Creates the DMAdminRightCheck subkey under HKLM if absent, or opens it if present, so a
''' successful check leaves that key in place. Any exception, such as missing write rights, yields
''' Nothing instead of an error.
''' </summary>
<System.Diagnostics.DebuggerStepThrough()>
Private Function TestSubKey(ByVal lPath As String) As Microsoft.Win32.RegistryKey

    Try
             
        ' Open the subkey with Write access.
        TestSubKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(lPath & "\DMAdminRightCheck", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)

    Catch
        TestSubKey = Nothing
        
    End Try
    
End Function
#End Region
''' <summary>
''' Logs and returns without acting when "FastTrackXL" is missing or has no HotKeysIF. VBLibProducts
''' must already be assigned.
''' </summary>
Public Sub UpdateXMLAutoColorSettings()
    
    If Not VBLibProducts.Contains("FastTrackXL") Then
        
        Logger.LogError("FastTrack product is missing.")
        Exit Sub
    End If
    
    With CType(VBLibProducts("FastTrackXL"), iVBLibProduct)
        If .HotKeysIF Is Nothing Then
            Logger.LogError("FastTrack's product doesn't have Hot Key interface.")
            Exit Sub
        End If
        
        .HotKeysIF.UpdateXmlAutoColorSettings
    End With
End Sub

''' <summary>
''' Always returns 0; neither vArray nor vDim is read.
''' </summary>
Public Function DMLBound(ByVal vArray As Object, Optional ByVal vDim As Integer = 1) As Integer
' This function will return the lower bound of a given array as an Integer type
    
    DMLBound = 0
        
End Function

''' <summary>
''' Returns -1 when vArray is not an array or UBound throws, e.g. vDim beyond the rank. An empty
''' array also gives -1. Example: a zero-based array of 3 items gives 2.
''' </summary>
Public Function DMUBound(ByVal vArray As Object, Optional ByVal vDim As Integer = 1) As Integer
' This function will returns the upper bound of a given array as an Integer type
    
    Try

        If Not IsArray(vArray) Then
            DMUBound = -1
            Exit Function
        End If
        
        DMUBound = UBound(vArray, vDim)
    
    Catch
        DMUBound = -1
        
    End Try
        
End Function


''' <summary>
''' Whether the library's own events run (iDMState turns them off while it works).
''' </summary>
Public GlobalEventsOn As Boolean = True

''' <summary>
''' The user's switch that turns every hot key off (RalroMex/Hotkeys/Excel DisableHotkeys).
''' </summary>
Public ReadOnly Property DisableHotkeys As Boolean
    Get
        Dim value As String = DefaultSettingsConnector.Instance.GetValue(OnlineSettingsConstants.HotkeysExcel, "DisableHotkeys")
        Return Not String.IsNullOrEmpty(value) AndAlso CBool(value)
    End Get
End Property

Public Function GetMsgBoxResultDescription(vResult As Object) As String
    Return If(vResult Is Nothing, "", vResult.ToString())
End Function
End Module
#End Region
