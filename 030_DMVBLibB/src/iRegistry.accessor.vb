Imports DMUtilities
Imports DMUtilities.StringUtilities
Imports EvtaTra.Utilities
Imports DMUtilities.RegistryUtility
Partial Public Class iRegistry
    Const kFDSPath As String = "SOFTWARE\BelreVo"

    Shared gFDSSettingsIF

    Private Shared Function OnlineSettings() As DefaultSettingsConnector
        Return DefaultSettingsConnector.Instance
    End Function
    
    ''' <summary>
    ''' vPath must begin with a full root name such as HKEY_CURRENT_USER. An unknown root makes
    ''' Registry.GetValue throw, which ends here as "".
    ''' </summary>
    Public Shared Function GetValue(vPath As String, vKey As String) As String
        '--------------------------------------------------------------
        ' This function returns the registry value from the specified
        ' registry path and registry key. If no value is returned or if
        ' an error occurs, this function returns a zero-length (empty) string.
        '  Input: vPath -- path to the registry key
        '         vKey  -- registry key
        ' Output: returns an empty string if no value or error occurs
        '         or if a zero-length string value is found
        '--------------------------------------------------------------
        Try
            GetValue = CStr(Microsoft.Win32.Registry.GetValue(vPath, vKey, ""))
        Catch ex As Exception
            Logger.LogError(ex)
            GetValue = ""
        End Try
    End Function
     
    ''' <summary>
    ''' A value under the root (vHKey) as text, "" when there is none.
    ''' </summary>
    Public Shared Function GetValue(vHKey As Integer, vKey As String, vValueName As String) As String
        Using regKey = OpenRegistryKey(vHKey, vKey)
            Return CStr(If(regKey?.GetValue(vValueName), ""))
        End Using
    End Function

    ''' <summary>
    ''' Maps a root handle constant to the matching RegistryKey. Any other value returns Nothing,
    ''' which every caller has to check before use.
    ''' </summary>
    Public Shared Function GetRegistryKeyFromHkey(vHKey As Integer) As Microsoft.Win32.RegistryKey
        Dim baseKey As Microsoft.Win32.RegistryKey

        If CType(vHKey, IntPtr) = Win.HKEY_CURRENT_USER Then
            baseKey = Microsoft.Win32.Registry.CurrentUser
        ElseIf CType(vHKey, IntPtr) = Win.HKEY_LOCAL_MACHINE Then
            baseKey = Microsoft.Win32.Registry.LocalMachine
        ElseIf CType(vHKey, IntPtr) = Win.HKEY_CURRENT_CONFIG Then
            baseKey = Microsoft.Win32.Registry.CurrentConfig
        ElseIf CType(vHKey, IntPtr) = Win.HKEY_CLASSES_ROOT Then
            baseKey = Microsoft.Win32.Registry.ClassesRoot
        ElseIf CType(vHKey, IntPtr) = Win.HKEY_USERS Then
            baseKey = Microsoft.Win32.Registry.Users
        Else
            baseKey = Nothing
        End If
        Return baseKey
    End Function


    Public Shared Function OpenRegistryKey(hKey As Integer, subkey As String) As Microsoft.Win32.RegistryKey
        '------------------------------------------------------------------
        ' This function receives HKEY root key and subkey and opens the
        ' specified subkey under that root.
        '  Input: hKey    -- HKEY root (see root key constants)
        '         subkey  -- the path under the root to the key itself
        ' Output: The function returns a Registration Key.  If failed,
        '         the function returns nothing.
        '------------------------------------------------------------------

        Dim baseKey = GetRegistryKeyFromHkey(hKey)
        If baseKey Is Nothing Then Return Nothing

        ' Opens read-only. The result is Nothing when the subkey is absent, and the caller must
        ' close it.
        Return baseKey.OpenSubKey(subkey)
    End Function

    Public Function SetBasicRegText(ByVal vKeyName As String,
                                     ByVal vItemName As String,
                                     ByVal vValue As String) As Boolean
        ' Writes under HKEY_CURRENT_USER when no root is given.
        Return SetBasicRegText(vKeyName, vItemName, vValue, Win.HKEY_CURRENT_USER)
    End Function

    ''' <summary>
    ''' keyFullName needs at least one backslash. Without one, IndexOf gives -1 and Substring(0, -1)
    ''' throws. Only these four root names are matched, spelled out in full and case-sensitively.
    ''' Any other root, HKEY_CURRENT_CONFIG included, returns Nothing.
    ''' </summary>
    Public Shared Function ObtainKey(keyFullName As String, permission As Microsoft.Win32.RegistryKeyPermissionCheck) As Microsoft.Win32.RegistryKey

        Dim baseName = keyFullName.Substring(0, keyFullName.IndexOf("\"))

        Select Case baseName
            Case "HKEY_CURRENT_USER"
                Return Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyFullName.Substring(keyFullName.IndexOf("\") + 1), permission)
            Case "HKEY_LOCAL_MACHINE"
                Return Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyFullName.Substring(keyFullName.IndexOf("\") + 1), permission)
            Case "HKEY_CLASSES_ROOT"
                Return Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(keyFullName.Substring(keyFullName.IndexOf("\") + 1), permission)
            Case "HKEY_USERS"
                Return Microsoft.Win32.Registry.Users.OpenSubKey(keyFullName.Substring(keyFullName.IndexOf("\") + 1), permission)
        End Select
    End Function

    ''' <summary>
    ''' vKey must not be Nothing. The value is read before the optional close, because reading a
    ''' closed key throws.
    ''' </summary>
    Public Shared Function GetKeyDefaultValue(ByVal vKey As Microsoft.Win32.RegistryKey, ByVal vClose As Boolean) As String
        GetKeyDefaultValue = CStr(vKey.GetValue(""))
        If vClose = True Then
            vKey.Close()
        End If
    End Function

    Shared Sub SetKeyDefaultValue(ByVal vKey As Microsoft.Win32.RegistryKey,
                                 ByVal vText As String, ByVal vClose As Boolean)

        '------------------------------------------------------------------------------
        ' The optional parameter, vText, might contain a variable name for a key
        ' value for instance, bgInfo or NormVersion.  The default value of
        ' the key, whose name is "", then appears as (Default) in the regedit
        ' window while its value is an empty spring. This value will become
        ' a variable value.  If vText contains a value, this function changes
        ' the content of the default variable value to a variable value in vText
        '  Input: vKey   -- registration key where the value will be set
        '         vText  -- new value of the key or nothing
        '         vClose -- True if the key will be closed at the end
        ' Output: Modified default value of the key
        '
        '  Note: An empty variable value, "", will appear as "[No text value]"
        '        if it is viewed with the registration key editor like Regedit.exe
        '        If a value of the variable is a null string, vbNullString,
        '        Registration key editor will display the value as "Value is
        '        not set" - meaning that the variable has not been assigned a value
        '-----------------------------------------------------------------------------

        If vText <> "" Then
            ' An empty or Nothing vText leaves the default value as it is, but the key is still
            ' closed when vClose is True.
            vKey.SetValue("", vText, Microsoft.Win32.RegistryValueKind.String)
        End If
        If vClose = True Then
            vKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing on both paths. A Nothing key means nothing is written and nothing is closed.
    ''' </summary>
    Public Shared Function SetText(ByVal vKey As Microsoft.Win32.RegistryKey, ByVal vValueName As String,
                                   ByVal vText As String, ByVal vClose As Boolean) As Object
        If vKey Is Nothing Then
            SetText = Nothing
        Else
            vKey.SetValue(vValueName, vText, Microsoft.Win32.RegistryValueKind.String)
            If vClose = True Then
                vKey.Close()
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns "" for a Nothing key or an absent value. The value is read before the close for the
    ''' same reason as in GetKeyDefaultValue.
    ''' </summary>
    Public Shared Function GetText(ByVal vKey As Microsoft.Win32.RegistryKey, ByVal vValueName As String,
                                   ByVal vClose As Boolean) As String
        If vKey Is Nothing Then
            GetText = ""
        Else
            Dim text As String = CStr(vKey.GetValue(vValueName, ""))
            If vClose = True Then
                vKey.Close()
            End If
            GetText = text
        End If
    End Function

    Public Shared Sub RemoveTextValue(ByVal vKey As Microsoft.Win32.RegistryKey, ByVal vValueName As String,
                                      ByVal vClose As Boolean)
        ' DeleteValue(name) throws when the value does not exist.
        Try
            vKey.DeleteValue(vValueName)
        Finally
            If vClose = True Then
                vKey.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' vType follows the Win32 value types: 1 string, 3 binary, 4 DWORD. Any other code writes
    ''' nothing. Errors are logged, not raised.
    ''' </summary>
    Public Shared Sub SetValue(vHKey As Integer, vKey As String, vValueName As String, vType As Short, vValue As Object)
        Dim fdsHKey As Integer
        Dim fdsPath As String
        Try
            ' When the key maps to a settings location, the write goes there and the registry is
            ' not touched. That path handles only types 1 and 4, and Date values are not converted
            ' on it.
            If GetFDSSettingValues(vHKey, vKey, fdsHKey, fdsPath) Then
                Using New iDMState()
                    Select Case vType
                        Case 1
                            FDSSetStringValue(fdsHKey, fdsPath, vValueName, CStr(vValue))
                        Case 4
                            FDSSetDWORDValue(fdsHKey, fdsPath, vValueName, CInt(vValue))
                    End Select
                    ' Exit Sub inside Using still disposes the iDMState.
                    Exit Sub
                End Using
            End If

            ' An unrecognised root makes GetRegistryKeyFromHkey return Nothing, so this line
            ' throws, and the exception is logged below.
            Using regKey As Microsoft.Win32.RegistryKey = GetRegistryKeyFromHkey(vHKey).OpenSubKey(vKey, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                ' A missing subkey is not created, so the value is silently not written.
                If regKey Is Nothing Then Return
                Using New iDMState()
                    If UCase(TypeName(vValue)) = "DATE" Then
                        vValue = mDOM.oDate2.MakeDMDateTime(CDate(vValue))
                    End If
                    Select Case vType
                        Case 1
                            regKey.SetValue(vValueName, vValue, Microsoft.Win32.RegistryValueKind.String)
                        Case 4
                            regKey.SetValue(vValueName, vValue, Microsoft.Win32.RegistryValueKind.DWord)
                        Case 3
                            regKey.SetValue(vValueName, vValue, Microsoft.Win32.RegistryValueKind.Binary)
                    End Select
                End Using
            End Using
        Catch ex As Exception
            Logger.LogError("Error attempting iRegistry.SetValue for " & vValueName, ex)
        End Try
    End Sub

    Public Sub DeleteValueWithDotNetApi(vHKey As Integer, vKey As String, vValueName As String)
        Dim baseKey = GetRegistryKeyFromHkey(vHKey)
        If baseKey Is Nothing Then Return
        Using regKey As Microsoft.Win32.RegistryKey = baseKey.OpenSubKey(vKey, True)
            If regKey IsNot Nothing Then
                regKey.DeleteValue(vValueName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Any exception leaves the default False as the result.
    ''' </summary>
    Public Shared Function KeyExists(vHKey As Integer, vKey As String) As Boolean
        Dim fdsHKey As Integer
        Try
            Dim fdsPath As String = ""
            If GetFDSSettingValues(vHKey, vKey, fdsHKey, fdsPath) Then
                KeyExists = FDSKeyExists(fdsHKey, fdsPath)
            Else
                Using regKey As Microsoft.Win32.RegistryKey = OpenRegistryKey(vHKey, vKey)
                    KeyExists = regKey IsNot Nothing
                End Using
            End If
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Returns Nothing when parent is Nothing. A missing child also comes back as Nothing, unless
    ''' close is True.
    ''' </summary>
    Shared Function ObtainChildkey(parent As Microsoft.Win32.RegistryKey, subkeyName As String, permission As Microsoft.Win32.RegistryKeyPermissionCheck, Optional close As Boolean = False) As Microsoft.Win32.RegistryKey

        '-----------------------------------------------------------------------------
        ' parent must be an opened registration key.  This function here does not
        ' close the parent key
        '-----------------------------------------------------------------------------
        If parent Is Nothing Then Return Nothing
        Dim openChild = parent.OpenSubKey(subkeyName, permission)
        If close = True Then openChild.Close()
        Return openChild
    End Function

    Private Shared Sub CheckAndCorrectRegWriteLocation(ByRef rRegLoc As Integer, vCallerName As Object, vRegKey As Object, vValueName As Object, vRegValue As Object)

        ' Location 4 is redirected to 1. Every other value passes through unchanged.
        If rRegLoc = 4 Then
            rRegLoc = 1
        End If

    End Sub
    

    ''' <summary>
    ''' Reads a value under a root (HKEY_CURRENT_USER ...) into rValue; False when the key or the
    ''' value isn't there. With vExpand, environment variables in it are expanded.
    ''' </summary>
    Public Shared Function GetValueC(vHKey As IntPtr, vKey As String, vValueName As String, ByRef rValue As String, Optional vExpand As Boolean = False) As Boolean
        Try
            Using regKey = OpenRegistryKey(vHKey.ToInt32, vKey)
                Dim value = regKey?.GetValue(vValueName)
                If value Is Nothing Then Return False
                rValue = If(vExpand, Environment.ExpandEnvironmentVariables(CStr(value)), CStr(value))
                Return True
            End Using
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A key under SOFTWARE\BelreVo is one of the program's settings: fdsPath gets its path in the
    ''' settings store (FDSSettingsDLL), fdsHKey its root.
    ''' </summary>
    Private Shared Function GetFDSSettingValues(vHKey As Integer, vKey As String, ByRef fdsHKey As Integer, ByRef fdsPath As String) As Boolean
        If vKey Is Nothing OrElse Not vKey.StartsWith(kFDSPath, StringComparison.OrdinalIgnoreCase) Then Return False
        fdsHKey = vHKey
        fdsPath = vKey.Substring(kFDSPath.Length).Trim("\"c)
        Return True
    End Function

    Private Shared Function OpenFDSSettings(fdsPath As String, vWrite As Boolean) As BelreVo.Interop.FDSSettingsDLL.FDSSettingsClass
        Dim settings As New BelreVo.Interop.FDSSettingsDLL.FDSSettingsClass
        settings.open(fdsPath, BelreVo.Interop.FDSSettingsDLL.FDSSettingsConstants.FDS_RA,
                      If(vWrite, BelreVo.Interop.FDSSettingsDLL.FDSSettingsConstants.FDS_RW, BelreVo.Interop.FDSSettingsDLL.FDSSettingsConstants.FDS_MP))
        Return settings
    End Function

    Private Shared Sub FDSSetStringValue(fdsHKey As Integer, fdsPath As String, vValueName As String, vValue As String)
        Dim settings = OpenFDSSettings(fdsPath, True)
        settings.setStringValue(vValueName, vValue)
        settings.close()
    End Sub

    Private Shared Sub FDSSetDWORDValue(fdsHKey As Integer, fdsPath As String, vValueName As String, vValue As Integer)
        Dim settings = OpenFDSSettings(fdsPath, True)
        settings.setDWORDValue(vValueName, vValue)
        settings.close()
    End Sub

    Private Shared Function FDSKeyExists(fdsHKey As Integer, fdsPath As String) As Boolean
        Dim key = kFDSPath & If(String.IsNullOrEmpty(fdsPath), "", "\" & fdsPath)
        Using userKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key), machineKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key)
            Return userKey IsNot Nothing OrElse machineKey IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' Writes a string value under the key of the root (vHKey), creating the key.
    ''' </summary>
    Public Function SetBasicRegText(ByVal vKeyName As String, ByVal vItemName As String, ByVal vValue As String, ByVal vHKey As IntPtr) As Boolean
        Try
            Using key = GetRegistryKeyFromHkey(vHKey.ToInt32).CreateSubKey(vKeyName)
                key.SetValue(vItemName, vValue, Microsoft.Win32.RegistryValueKind.String)
            End Using
            Return True
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function
End Class
