Imports EvtaTra.Utilities

Partial Public Class iKeyCollection

    Private gKeys As Dictionary(Of String, iKey)
    Private gXML As iXML
    Private gKeyChanged As Boolean

    Public Sub New()

    End Sub

    Public Property KeyChanged() As Boolean
        Get
            KeyChanged = gKeyChanged
        End Get
        Set(vChange As Boolean)
            gKeyChanged = vChange
        End Set
    End Property

    Public ReadOnly Property KeyCollection() As Dictionary(Of String, iKey)
        Get
            KeyCollection = gKeys
        End Get
    End Property

    Public Sub InitKeys(Optional vNotifyOnCreate As Boolean = True, Optional vRestoreFromFile As Boolean = False)
        LoadKeyDefinitionsFromDatabase()
    End Sub

    Private Function CreateKeyDefinitionFromXML(ByVal vID As Integer) As iKey
        Try
            Dim vKeyName As String
            Dim vKeyMod As Integer
            Dim vKeyValue As Integer
            Dim vKeyExcel As Boolean
            Dim vKeyAdmin As Boolean

            ' Name is read from node vID, which becomes the cursor; the other four attributes
            ' pass Nothing as the node, so they are read from it too.
            vKeyName = ParseXmlEntryToString("Name", vID)
            vKeyMod = ParseXmlEntryToLong("Mod")
            vKeyValue = ParseXmlEntryToLong("VKey")
            vKeyExcel = ParseXmlEntryToBoolean("Excel")
            vKeyAdmin = ParseXmlEntryToBoolean("Admin")

            Return New iKey(vKeyName, vKeyMod, vKeyValue, vKeyExcel, vKeyAdmin)
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try

    End Function

    Private Function ParseXmlEntryToLong(ByVal Key As String) As Integer
        ' CInt throws on non-numeric text or values beyond the Integer range. Fractions round
        ' to the nearest even number, so "2.5" gives 2.
        Return CInt(gXML.GAttr(Key, Nothing))
    End Function

    Private Function ParseXmlEntryToBoolean(ByVal Key As String) As Boolean
        Return mDOM.oString.ConvertToBool((gXML.GAttr(Key, Nothing)))
    End Function

    Private Function ParseXmlEntryToString(ByVal Key As String, ByVal vID As Integer) As String
        Return iString.TranslateIntoSymbol(gXML.GAttr(Key, gXML.oNodes(vID)))
    End Function

    Public Function IsAdminKey(vKey As String) As Boolean
        Try
            Dim LookKey As iKey
            ' An unknown key or any lookup error gives False, so the key is treated as
            ' non-admin.
            If gKeys.TryGetValue(vKey, LookKey) Then
                Return LookKey.KeyAdmin
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Reads the key definitions of the user's region from the settings (Keys): one Key element
    ''' per key under the root, with Name, Mod, VKey, Excel and Admin.
    ''' </summary>
    Private Sub LoadKeyDefinitionsFromDatabase()
        gKeys = New Dictionary(Of String, iKey)(StringComparer.OrdinalIgnoreCase)
        gXML = New iXML
        Dim keysXml As String = HotkeyData.Keys(HotkeyData.Region)
        If String.IsNullOrEmpty(keysXml) Then
            Logger.LogWarning("No key definitions for region " & HotkeyData.Region)
            Return
        End If
        gXML.XML = keysXml
        Dim nodes = gXML.gNodes("Key")
        For vID As Integer = 0 To nodes.Count - 1
            gXML.oNode = nodes(vID)
            Dim key As iKey = CreateKeyDefinitionFromXML(vID)
            If key IsNot Nothing AndAlso Not gKeys.ContainsKey(key.KeyName) Then gKeys.Add(key.KeyName, key)
        Next
    End Sub

    ''' <summary>
    ''' The definition of the key by its name ("Ctrl+Shift+A" ...), Nothing when there is none.
    ''' </summary>
    Public Function GetKey(vKeyName As String) As iKey
        Dim key As iKey = Nothing
        If gKeys IsNot Nothing Then gKeys.TryGetValue(vKeyName, key)
        Return key
    End Function
End Class
