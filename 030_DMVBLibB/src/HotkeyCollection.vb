' Wraps a dictionary of HotkeyModel objects keyed by hot key string and compares it with another
' collection. Deletion is soft: RemoveHotkey only flags a model, and AddHotkey may replace a
' flagged entry but refuses a live one. CalculateDifferences first adds deleted placeholders for
' keys found only in the other collection, then sets HasChanged on every entry by comparing
' PermanentName. The first two constructors keep the dictionary they are given, so changes act on
' HotkeyData.Hotkeys or the imported dictionary itself. The copy constructor builds a new
' HotkeyModel from each source model.
Imports EvtaTra
Imports EvtaTra.Utilities.ExtensionMethods

Public Class HotkeyCollection : Implements IEnumerable
    Private ReadOnly _hotkeys As Dictionary(Of String, HotkeyModel)

    Sub New()
        _hotkeys = HotkeyData.Hotkeys
        VerifyIfHotkeysIsNothing()
    End Sub

    Sub New(vImportedHotkeys As Dictionary(Of String, HotkeyModel))
        _hotkeys = vImportedHotkeys
        VerifyIfHotkeysIsNothing()
    End Sub

    Sub New(vHotkeyCollection As HotkeyCollection)
        _hotkeys = New Dictionary(Of String, HotkeyModel)
        For Each lHotkey In vHotkeyCollection.Values
            ' Each copy is keyed by its HotKey, not by the source's key, and a duplicate HotKey
            ' makes Add throw ArgumentException out of the constructor.
            _hotkeys.Add(lHotkey.HotKey, New HotkeyModel(lHotkey))
        Next
    End Sub

    Private Sub VerifyIfHotkeysIsNothing()
        If _hotkeys Is Nothing Then Throw New ApplicationException("There was an error retrieving the Hot Keys.")
    End Sub

    Public Function Item(vKey As String) As HotkeyModel
        ' A missing key throws KeyNotFoundException; TryGetValue or ContainsKey can test first.
        Return _hotkeys(vKey)
    End Function

    ''' <summary>
    ''' If the key exists in the collection, it sets the reference variable given and returns true.
    ''' Otherwise, if the key does not exist in the collection, then it returns false and does not change the reference variable given.
    ''' </summary>
    Public Function TryGetValue(vKey As String, ByRef vOut As HotkeyModel) As Boolean
        Return _hotkeys.TryGetValue(vKey, vOut)
    End Function

    Public Function ContainsKey(vKey As String) As Boolean
        Return _hotkeys.ContainsKey(vKey)
    End Function

    Public Function Keys() As Dictionary(Of String, HotkeyModel).KeyCollection
        Return _hotkeys.Keys
    End Function

    Public Function Values() As Dictionary(Of String, HotkeyModel).ValueCollection
        Return _hotkeys.Values
    End Function

    Public Function Count() As Integer
        Return _hotkeys.Count
    End Function

    Public Function AddHotkey(vHotkeyToAdd As HotkeyModel) As Boolean
        Try
            ' The check and removal go by DefaultKey, while the insert below goes by HotKey. A
            ' deleted entry under DefaultKey is dropped so the new model can take its place, and a
            ' live one aborts the add.
            If _hotkeys.ContainsKey(vHotkeyToAdd.DefaultKey) Then
                If _hotkeys(vHotkeyToAdd.DefaultKey).IsDeleted = True Then
                    _hotkeys.Remove(vHotkeyToAdd.DefaultKey)
                Else
                    Throw New Exception("You are trying to add a key that is still in use.")
                End If
            End If
            vHotkeyToAdd.HasChanged = True
            ' Add throws if any entry already holds this HotKey. The Catch logs that, the in-use
            ' case and a Nothing argument, then returns False.
            _hotkeys.Add(vHotkeyToAdd.HotKey, vHotkeyToAdd)
            Return True
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return False
        End Try
    End Function

    Public Function RemoveHotkey(vKey As String) As Boolean
        Try
            If _hotkeys.ContainsKey(vKey) Then
                ' The entry stays in the dictionary, only flagged, so the difference calculation
                ' can still see it. A missing key changes nothing and still returns True.
                _hotkeys(vKey).MarkAsDeletedAndChanged()
            End If
            Return True
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return False
    End Function

    ' The purpose of this sub is to find out which hotkeys have been changed, and added, and deleted, since this collection was created.
    Public Sub CalculateDifferences(vCollection As HotkeyCollection)
        ' Placeholders are added before marking, so MarkChangedHotkeys evaluates them against the
        ' other collection as well.
        AddDeletedHotkeys(vCollection)
        MarkChangedHotkeys(vCollection)
    End Sub

    ' Add Hot Keys which were deleted
    Private Sub AddDeletedHotkeys(vCollection As HotkeyCollection)
        Try
            ' For example, if the other collection holds keys A and B and this one holds only A, a
            ' placeholder for B with IsDeleted set is added.
            For Each lHotkey As KeyValuePair(Of String, HotkeyModel) In vCollection
                If Not _hotkeys.ContainsKey(lHotkey.Key) Then
                    Dim lAddedHotkey = New HotkeyModel With {
                        .DefaultKey = lHotkey.Key,
                        .IsDeleted = True
                    }
                    _hotkeys.Add(lHotkey.Key, lAddedHotkey)
                End If
            Next
        Catch ex As Exception
            ' A failure stops the loop, but placeholders added before it stay in the dictionary.
            EvtaTra.Utilities.Logger.LogError("There was an error marking the Hot Keys as deleted during our diff.", ex)
        End Try
    End Sub

    ' A hotkey has changed if the given collection does not have its key, or has it with a different PermanentName
    Private Sub MarkChangedHotkeys(vCollection As HotkeyCollection)
        Try
            ' Only model properties change inside the loop, not the dictionary, so assigning while
            ' enumerating is allowed.
            For Each lHotkey In _hotkeys
                Dim lHotkeyFromFile As HotkeyModel
                ' OrElse short-circuits, so a missing key marks the entry changed without reading
                ' lHotkeyFromFile. With Save here and save in the other collection under the same
                ' key, HasChanged becomes False.
                lHotkey.Value.HasChanged =
                    Not vCollection.TryGetValue(lHotkey.Key, lHotkeyFromFile) OrElse
                    Not lHotkey.Value.PermanentName.EqualsIgnoreCase(lHotkeyFromFile.PermanentName)
            Next
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("There was an error finding and marking changed Hot Keys.", ex)
        End Try
    End Sub

    Public Function FindHotkeyFromAction(vAction As ActionModel) As HotkeyModel
        Try
            If vAction Is Nothing Then Return Nothing

            ' The first match in dictionary order is returned, and deleted models are not skipped.
            For Each lHotkey In _hotkeys.Values
                If lHotkey.PermanentName.EqualsIgnoreCase(vAction.Name) Then
                    Return lHotkey
                End If
            Next
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetHotkeyModelByActionID(vActionID As String) As HotkeyModel
        Try
            For Each lHotkey In _hotkeys.Values
                ' As in FindHotkeyFromAction, deleted models can match, and the first
                ' case-insensitive ActionID match is returned, or Nothing.
                If lHotkey.ActionID.EqualsIgnoreCase(vActionID) Then
                    Return lHotkey
                End If
            Next
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' For Each over this collection yields the dictionary's KeyValuePair(Of String,
        ' HotkeyModel) items as Object.
        Return _hotkeys.GetEnumerator()
    End Function

    ''' <summary>
    ''' The hot keys of one product (by Application, ignoring case) that aren't deleted.
    ''' </summary>
    Public Function GetHotkeysByApplication(vProductName As String) As Collection
        ' The result is a one-based VB Collection, and an unknown product gives an empty
        ' Collection, not Nothing.
        Dim result As New Collection
        For Each lHotkey In _hotkeys.Values
            If Not lHotkey.IsDeleted AndAlso lHotkey.Application.EqualsIgnoreCase(vProductName) Then result.Add(lHotkey)
        Next
        Return result
    End Function
End Class
