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

    ''' <summary>
    ''' The 1-based place of the entry (that object) in the list, 0 when it is not there.
    ''' </summary>
    Private Function EntryIndex(ByVal vList As Collection, ByVal vEntry As Object) As Integer
        For i As Integer = 1 To vList.Count
            If vList(i) Is vEntry Then Return i
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The entry at the 1-based vIndex becomes vEntry, under its name; with vIndex 0, vEntry joins
    ''' the end.
    ''' </summary>
    Private Sub SetEntry(ByVal vList As Collection, ByVal vIndex As Integer, ByVal vEntry As Object)
        If vIndex > 0 Then vList.Remove(vIndex)
        If vIndex > 0 AndAlso vIndex <= vList.Count Then vList.Add(vEntry, EntryName(vEntry), vIndex) Else vList.Add(vEntry, EntryName(vEntry))
    End Sub

    ''' <summary>
    ''' Puts the style a style window gives back among the styles (the settings' styles, table or
    ''' row/column styles, each under its name): in vOld's place when it replaces vOld, else at the
    ''' end. False, nothing put, when its name is empty or another style's (names match as the
    ''' styles' keys do, whatever their case).
    ''' </summary>
    Friend Function PutStyle(ByVal vStyles As Collection, ByVal vStyle As Object, ByVal vOld As Object) As Boolean
        Dim lName As String = EntryName(vStyle)
        If String.IsNullOrWhiteSpace(lName) OrElse (vStyles.Contains(lName) AndAlso vStyles(lName) IsNot vOld) Then Return False
        SetEntry(vStyles, If(vOld Is Nothing, 0, EntryIndex(vStyles, vOld)), vStyle)
        Return True
    End Function

    ''' <summary>
    ''' Where the settings' toggles, and for a cell style the table and row/column styles' parts,
    ''' hold vOld, they hold vNew, which took its place among the styles.
    ''' </summary>
    Friend Sub FollowStyle(ByVal vSettings As cUserSettings, ByVal vOld As Object, ByVal vNew As Object)
        Dim lToggleType As Type = If(TypeOf vNew Is cStyle, GetType(cStyleToggle), If(TypeOf vNew Is cTableStyle, GetType(cTableStyleToggle), GetType(cRowColumnStyleToggle)))
        For Each lToggle In SettingToggles(vSettings, lToggleType)
            Dim lIndex As Integer = EntryIndex(ToggleEntries(lToggle), vOld)
            If lIndex > 0 Then SetEntry(ToggleEntries(lToggle), lIndex, vNew)
        Next
        If Not TypeOf vNew Is cStyle Then Return
        For Each lStyle As StyleBase In vSettings.TableStyles.Cast(Of StyleBase).Concat(vSettings.RowColumnStyles.Cast(Of StyleBase))
            For Each lPart In lStyle.GetType().GetFields().Where(Function(f) f.FieldType Is GetType(cStyle) AndAlso f.GetValue(lStyle) Is vOld)
                lPart.SetValue(lStyle, vNew)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The sample a style preview shows, as its option buttons choose (none: short data).
    ''' </summary>
    Friend Function PreviewSample(ByVal vDataLong As Boolean, ByVal vDataMedium As Boolean, ByVal vDate As Boolean, ByVal vText As Boolean) As Object
        If vDataLong Then Return 1234567.89
        If vDataMedium Then Return 12345.6
        If vDate Then Return Date.Today
        If vText Then Return "Text"
        Return 12.3
    End Function

End Module
