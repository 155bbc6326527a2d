' Keeps a reference workbook in step with the current hotkey assignments, either an examples
' workbook or a printable hotkey sheet, chosen by the two factory methods. Each factory passes the
' workbook path and a RangeNameBuilder that turns a macro's permanent name into the workbook name
' of its key cell. Constructing the object opens or reuses the workbook and at once writes each
' matching hotkey's key string into its named cell, then sorts the hot key table. During that
' update, events and screen updating are switched off; a Finally block restores them and marks the
' workbook as saved.
Imports System.IO
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports Microsoft.Office.Interop.Excel

Public Class ExamplesWorkbook
    Private ReadOnly _workbook As Workbook
    Private ReadOnly _macroToNamedRange As RangeNameBuilder

    ''' <summary>
    ''' Names in the print workbook's naming scheme whose cell one column to the left also receives
    ''' the hotkey's friendly name when the key is written.
    ''' </summary>
    Private Shared RenamableActions As New List(Of String) From {
        "MySmartCycle9.HotKey",
        "MySmartCycle10.HotKey",
        "MySmartCycle11.HotKey",
        "MySmartCycle12.HotKey",
        "MySmartCycle13.HotKey",
        "MyTableStyleToggle1.HotKey",
        "MyTableStyleToggle2.HotKey",
        "MyTableStyleToggle3.HotKey",
        "MyTableStyleToggle4.HotKey",
        "MyTableStyleToggle5.HotKey"
    }

    Public Shared Function GetExamples() As ExamplesWorkbook
        Return New ExamplesWorkbook(DMUtilities.PrometheusFile.FastTrackExamples.Path, New RangeNameBuilder(AddressOf GetExamplesRangeName))
    End Function

    Public Shared Function GetHotKeyPrint() As ExamplesWorkbook
        Return New ExamplesWorkbook(DMUtilities.PrometheusFile.PrintWorkbook.Path, New RangeNameBuilder(AddressOf GetPrintWorkbookRangeName))
    End Function

    ''' <summary>
    ''' For example, macro name Foo maps to bdm.fasttrack.Foo.key.edm.
    ''' </summary>
    Private Shared Function GetExamplesRangeName(macroName As String) As String
        Return "bdm.fasttrack." & macroName & ".key.edm"
    End Function

    Private Shared Function GetPrintWorkbookRangeName(macroName As String) As String
        Return macroName & ".HotKey"
    End Function

    Private Sub New(fullPath As String, macroToNamedRange As RangeNameBuilder)
        Try
            _macroToNamedRange = macroToNamedRange
            Dim fileName As String = Path.GetFileName(fullPath)
            ' A workbook that is already open is reused and refreshed with the current hotkeys.
            ' One opened here is refreshed as well.
            If HostApp.Workbooks.HasWorkbookWithName(fileName) Then
                _workbook = HostApp.Workbooks(fileName)
            Else
                ' Opens read-only without updating links, ignoring the read-only recommendation,
                ' with no notify prompt and without adding to the recent files list.
                _workbook = HostApp.Workbooks.Open(fullPath, False, True, , , , True, , , , False, , False)
            End If
            UpdateHotKeyInfo()
        Catch ex As Exception
            Logger.LogError("Could not create examples workbook: ", ex)
            ' Rethrown after logging so a caller never receives a partly built instance.
            Throw
        End Try
    End Sub

    Private Sub UpdateHotKeyInfo()
        Try
            If _workbook Is Nothing Then Exit Sub

            ' Switched off before the checks below so the Finally block, which also runs on these
            ' early exits, always has a matching state to restore.
            DisableUpdateState()

            ' When hotkeys are disabled, the workbook keeps whatever key strings it already holds.
            If DMVBLibB.iVBLibPublic.AreHotKeysDisabled() Then Exit Sub

            Dim hotkeys As Dictionary(Of String, DMVBLibB.HotkeyModel) = DMVBLibB.HotkeyData.Hotkeys
            If hotkeys Is Nothing Then
                Logger.LogWarning("Hot Key mapping is null")
                Exit Sub
            End If

            For Each hotkeyPair In hotkeys
                SetHotKeyInfoIfExists(hotkeyPair.Value)
            Next

            ' After writing, the table in A9:F164 of the Hot Keys sheet is sorted by its first
            ' column.
            Dim sortKey As Range = _workbook.Sheets(1).Range("'Hot Keys'!$A$9")
            _workbook.Sheets(1).Range("'Hot Keys'!$A$9:'Hot Keys'!$F$164").Sort(Key1:=sortKey)
        Catch ex As Exception
            Logger.LogWarning("Exception updating spreadsheet examples workbook: ", ex, 3)
        Finally
            RestoreUpdateState()
        End Try
    End Sub

    Public Sub ActivateStartSheet(rangeName As String)
        Try
            ' An empty name shows the second sheet instead of a named start cell; an unknown name
            ' leaves the active sheet as it is.
            If rangeName = "" Then
                _workbook.Sheets(2).Activate()
                Exit Sub
            End If

            Dim startRange As Range = _workbook.Names.TryGetRange("bdm.fasttrack." & rangeName & ".start.edm")
            If startRange Is Nothing Then Exit Sub

            startRange.Worksheet.Activate()
            startRange.Select()
        Catch ex As Exception
            Logger.LogDebug("Could not activate start sheet: ", ex, 3)
        End Try
    End Sub

    Private Sub SetHotKeyInfoIfExists(hotKeyInfo As DMVBLibB.HotkeyModel)
        Try
            If hotKeyInfo Is Nothing Then Exit Sub

            Dim macroName As String = hotKeyInfo.PermanentName
            ' Only hotkeys whose key cell name exists in this workbook are written; the others are
            ' skipped without a log entry.
            If IsMacroInWorkbook(macroName) Then
                SetKeyString(hotKeyInfo)
            End If
        Catch ex As Exception
            Logger.LogWarning("Could not set Hot Key info for " & hotKeyInfo.PermanentName & " : ", ex, 3)
        End Try
    End Sub

    Private Function IsMacroInWorkbook(macroName As String) As Boolean
        Dim keyRangeName As String = GetKeyRangeName(macroName)
        Return GaldaTro.SafeXLCalls.TryGetName(_workbook, keyRangeName) IsNot Nothing
    End Function

    Private Sub SetKeyString(hotKeyInfo As DMVBLibB.HotkeyModel)
        Try
            If hotKeyInfo Is Nothing Then Exit Sub

            Dim macroName As String = hotKeyInfo.PermanentName
            Dim keyString As String = hotKeyInfo.HotKey
            Dim keyRangeName As String = GetKeyRangeName(macroName)
            SetRange(_workbook, keyRangeName, hotKeyInfo.FriendlyName, keyString)
        Catch ex As Exception
            Logger.LogWarning("Could not set Hot Key key string for " & hotKeyInfo.PermanentName & ": ", ex, 3)
        End Try
    End Sub

    Private Sub SetRange(exampleWorkbook As Workbook, rangeName As String, hotkeyName As String, rangeValue As String)
        Dim keyName As Name = GaldaTro.SafeXLCalls.TryGetName(exampleWorkbook, rangeName)
        If keyName IsNot Nothing Then
            ' The key string goes into the named cell; for names in RenamableActions, the friendly
            ' name goes into the cell just left of it.
            keyName.RefersToRange.Value = rangeValue
            If RenamableActions.Contains(keyName.NameLocal) Then
                exampleWorkbook.Sheets(1).Range(keyName.RefersToLocal).Offset(0, -1) = hotkeyName
            End If
        End If
    End Sub

    Private Function GetKeyRangeName(macroName As String) As String
        Return _macroToNamedRange.Invoke(macroName)
    End Function

    Private Sub DisableUpdateState()
        Try
            oDMVBLib.iPublic.DMEventsOn = False
        Catch ex As Exception
            Logger.LogDebug("Could not set DMEventsOn: ", ex, 3)
        End Try
        GaldaTro.SafeXLCalls.TrySetScreenUpdating(HostApp, False)
    End Sub

    Private Sub RestoreUpdateState()
        GaldaTro.SafeXLCalls.TrySetScreenUpdating(HostApp, True)
        Try
            oDMVBLib.iPublic.DMEventsOn = True
            ' Marking the workbook saved keeps these programmatic edits from raising a save prompt
            ' when it closes.
            _workbook.Saved = True
        Catch ex As Exception
            Logger.LogDebug("Could not set DMEventsOn: ", ex, 3)
        End Try
    End Sub
End Class
