''' <summary>
''' The work under the user settings window (VbaForms.fUserSettings) that needs no window: its
''' fields read and written by the settings' field names, and the toggles' lists of entries.
''' </summary>
Module mUserSettingsForm

    Friend Function SettingValue(ByVal vSettings As cUserSettings, ByVal vField As String) As Object
        Return GetType(cUserSettings).GetField(vField).GetValue(vSettings)
    End Function

    ''' <summary>
    ''' Sets the field to what a control shows: a style field takes the style of that name, any
    ''' other the value converted to its type. False, the field unchanged, when it doesn't convert
    ''' (a number field holding text).
    ''' </summary>
    Friend Function SetSettingValue(ByVal vSettings As cUserSettings, ByVal vField As String, ByVal vValue As Object) As Boolean
        Dim lField = GetType(cUserSettings).GetField(vField)
        Try
            lField.SetValue(vSettings, If(lField.FieldType Is GetType(cStyle), vSettings.Styles.Item(CStr(vValue)), CTypeDynamic(vValue, lField.FieldType)))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The settings' toggles of that type, in the order of their fields, whose field name starts
    ''' with vPrefix (with vOthers: doesn't); the toggles the settings lack are left out.
    ''' </summary>
    Friend Function SettingToggles(ByVal vSettings As cUserSettings, ByVal vType As Type, Optional ByVal vPrefix As String = "", Optional ByVal vOthers As Boolean = False) As List(Of Object)
        Return (From lField In GetType(cUserSettings).GetFields()
                Where lField.FieldType Is vType AndAlso lField.Name.StartsWith(vPrefix) <> vOthers
                Select lField.GetValue(vSettings)).Where(Function(t) t IsNot Nothing).ToList()
    End Function

    ''' <summary>
    ''' The lists that hold a toggle's entries, 1-based: a style toggle's styles, a table or
    ''' row/column toggle's styles, a number toggle's settings and, in step with them, the values
    ''' it looks for.
    ''' </summary>
    Private Function EntryLists(ByVal vToggle As Object) As Collection()
        If TypeOf vToggle Is cLongToggle Then Return New Collection() {vToggle.Settings.Collection, vToggle.LookFors.Collection}
        If TypeOf vToggle Is cStyleToggle Then Return New Collection() {vToggle.Styles.Collection}
        Return New Collection() {vToggle.Styles.Styles}
    End Function

    ''' <summary>
    ''' What a list shows for an entry: a style's name, a number as it is.
    ''' </summary>
    Private Function EntryName(ByVal vEntry As Object) As String
        If TypeOf vEntry Is cStyle Then Return vEntry.FriendlyName
        If TypeOf vEntry Is StyleBase Then Return vEntry.Name
        Return CStr(vEntry)
    End Function

    Friend Function ToggleEntries(ByVal vToggle As Object) As Collection
        Return EntryLists(vToggle)(0)
    End Function

    Friend Function ToggleEntryNames(ByVal vToggle As Object) As List(Of String)
        Return ToggleEntries(vToggle).Cast(Of Object).Select(AddressOf EntryName).ToList()
    End Function

    ''' <summary>
    ''' Adds the entry at the end of the toggle (a style under its name); False when the toggle
    ''' holds that style already.
    ''' </summary>
    Friend Function AddToggleEntry(ByVal vToggle As Object, ByVal vEntry As Object) As Boolean
        Dim lKey As String = If(TypeOf vEntry Is cStyle OrElse TypeOf vEntry Is StyleBase, EntryName(vEntry), Nothing)
        If lKey IsNot Nothing AndAlso ToggleEntries(vToggle).Contains(lKey) Then Return False
        For Each lEntries In EntryLists(vToggle)
            lEntries.Add(vEntry, lKey)
        Next
        Return True
    End Function

    Friend Sub RemoveToggleEntry(ByVal vToggle As Object, ByVal vIndex As Integer)
        For Each lEntries In EntryLists(vToggle)
            If vIndex >= 1 AndAlso vIndex <= lEntries.Count Then lEntries.Remove(vIndex)
        Next
    End Sub

    ''' <summary>
    ''' Moves the 1-based entry one place up (or down) and gives its new place; the first stays
    ''' first going up, the last last going down.
    ''' </summary>
    Friend Function MoveToggleEntry(ByVal vToggle As Object, ByVal vIndex As Integer, ByVal vUp As Boolean) As Integer
        Dim lTo As Integer = If(vUp, vIndex - 1, vIndex + 1)
        If vIndex < 1 OrElse lTo < 1 OrElse lTo > ToggleEntries(vToggle).Count Then Return vIndex
        For Each lEntries In EntryLists(vToggle)
            If Math.Max(vIndex, lTo) > lEntries.Count Then Continue For
            Dim lEntry As Object = lEntries(vIndex)
            Dim lKey As String = If(TypeOf lEntry Is cStyle OrElse TypeOf lEntry Is StyleBase, EntryName(lEntry), Nothing)
            lEntries.Remove(vIndex)
            If lTo > lEntries.Count Then lEntries.Add(lEntry, lKey) Else lEntries.Add(lEntry, lKey, lTo)
        Next
        Return lTo
    End Function

End Module
