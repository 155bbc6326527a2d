Imports EvtaTra.Utilities

Public Class iHotKeys
    Public Function MacroHotKey(vMacroProdIndex As Integer) As String
        Return ""
    End Function
    Public Function HotkeyModelKeyByActionID(vActionID As String) As String
        Try
            ' A new HotkeyCollection is built on every call. The result is "" when there is no
            ' match and Nothing when the lookup throws, so callers must handle both.
            Dim hkMacro As HotkeyModel = (New HotkeyCollection).GetHotkeyModelByActionID(vActionID)
            Return If(hkMacro Is Nothing, "", hkMacro.HotKey)

        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' The name the user sees for the action (the hot key's friendly name), "" when no hot key has
    ''' that ActionID.
    ''' </summary>
    Public Function ActionNameByActionID(vActionID As String) As String
        Dim hkMacro As HotkeyModel = (New HotkeyCollection).GetHotkeyModelByActionID(vActionID)
        Return If(hkMacro Is Nothing, "", hkMacro.FriendlyName)
    End Function

    ''' <summary>
    ''' The key definitions of the user's region, read once.
    ''' </summary>
    Public Function GetKeys() As iKeyCollection
        If mDOM.gKeyCollection Is Nothing Then
            mDOM.gKeyCollection = New iKeyCollection
            mDOM.gKeyCollection.InitKeys()
        End If
        Return mDOM.gKeyCollection
    End Function
End Class
