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

            ' Only Name is read from node vID. The other four attributes pass Nothing as the
            ' node, so they do not depend on vID.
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
End Class
