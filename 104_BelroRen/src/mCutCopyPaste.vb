Imports Excel = Microsoft.Office.Interop.Excel

Module mCutCopyPaste

#Region "Constants Private To This Module"
    'Used in determining which UI error dialogs may be displayed
    Const gMsgNumMatchChars As Short = 20   'If this constant is changed, update gMsgDontDisplay accordingly
    Const gMsgDelim As String = "|"
    ''' <summary>
    ''' Delimiters surround every entry so a match must start at an entry's beginning.
    ''' </summary>
    Const gMsgDontDisplay As String = gMsgDelim & "Application-defined or" & gMsgDelim & "Unable to get the Show" & gMsgDelim & "Paste method of Worksh" & gMsgDelim
#End Region 'Constants Private To This Module

#Region "Modular Variables"
    Private gLinkMap As cLinkMap        'object to track linked-versus-non-linked source items on the Clipboard
    Private gHaveLinkMap As Boolean
    Private gUndoB4Paste As Boolean     'TRUE means we're undoing before a Paste
    Private gCopyRowCount As Integer
    Private gCopyColCount As Integer
#End Region 'Modular Variables

#Region "FillDown/Right Helper Method"

    Private Sub HandleSingleCellFillRange(ByRef rRng As Excel.Range, vDirection As String)
        'Use this method to add a second cell to the input range rrng if the ActiveCell is the only cell in rRng.
        With rRng
            Select Case vDirection
                ' One cell is added below so the fill has a source and target. B5 becomes B5:B6.
                Case "Up" : rRng = .Resize(.Rows.Count + 1)
                Case "Down"
                    If .Row > 1 Then
                        ' The range is grown one row upward so the cell above becomes the fill
                        ' source: B5 becomes B4:B5. In row 1 the range is left unchanged, since
                        ' offset -1 would leave the sheet.
                        rRng = .Resize(.Rows.Count + 1).Offset(RowOffset:=-1)
                    End If
                Case "Left" : rRng = .Resize(ColumnSize:=.Columns.Count + 1)
                Case "Right"
                    If .Column > 1 Then
                        ' C3 becomes B3:C3. In column 1 the range is left unchanged.
                        rRng = .Resize(ColumnSize:=.Columns.Count + 1).Offset(ColumnOffset:=-1)
                    End If
            End Select
        End With
    End Sub

#End Region 'FillDown/Right Helper Method

#Region "Misc Procs"

    Private Sub HandleUIError()
        Dim lError As Integer
        lError = Err.Number

        ' Don't display any UI errors that do not have a valid description number.
        If Err.Number = 1004 Then
            ' Only the first gMsgNumMatchChars characters of the description are compared. Each
            ' listed entry must start with them to be suppressed.
            If InStr(1, gMsgDontDisplay, gMsgDelim & Left$(Err.Description, gMsgNumMatchChars), vbTextCompare) = 0 Then
                DMVBLibB.iScreen.DMMsgBox("", Err.Description, vbExclamation, "Microsoft Excel", Nothing)
            Else
                'do nothing; this is a eval return message that we don't care about.
            End If
        Else
            'do nothing; no need to display every error
        End If
    End Sub

    Public Sub AddExcelCCPHotKeys()
        Try
            Dim hotkeyCollection As New DMVBLibB.HotkeyCollection
            Dim dict = DMVBLibB.HotkeyData.Actions

            AddNativeHotkey(hotkeyCollection, dict, "DMCut", "Ctrl x")
            AddNativeHotkey(hotkeyCollection, dict, "DMCut", "Shift Delete")
            AddNativeHotkey(hotkeyCollection, dict, "DMCopy", "Ctrl c")
            AddNativeHotkey(hotkeyCollection, dict, "DMCopy", "Ctrl Insert")
            AddNativeHotkey(hotkeyCollection, dict, "DMPaste", "Ctrl v")
            AddNativeHotkey(hotkeyCollection, dict, "DMPaste", "Shift Insert")
            AddNativeHotkey(hotkeyCollection, dict, "DMFillDown", "Ctrl d")
            AddNativeHotkey(hotkeyCollection, dict, "DMFillRight", "Ctrl r")

            ' Mappings are saved once at the end. An exception before this point saves none of
            ' them.
            DMVBLibB.HotkeyData.SaveChangedMappings(hotkeyCollection)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub RemoveExcelCCPHotKeys()
        Try
            ' The key list must mirror AddExcelCCPHotKeys or some replaced keys stay mapped.
            Dim coll As New DMVBLibB.HotkeyCollection
            coll.RemoveHotkey("Ctrl x")
            coll.RemoveHotkey("Shift Delete")
            coll.RemoveHotkey("Ctrl c")
            coll.RemoveHotkey("Ctrl Insert")
            coll.RemoveHotkey("Ctrl v")
            coll.RemoveHotkey("Shift Insert")
            coll.RemoveHotkey("Ctrl d")
            coll.RemoveHotkey("Ctrl r")
            DMVBLibB.HotkeyData.SaveChangedMappings(coll)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Private Function AddNativeHotkey(lHotkeys As DMVBLibB.HotkeyCollection, lActions As Dictionary(Of String, DMVBLibB.ActionModel), vActionName As String, vKey As String)
        Try
            ' A missing action name throws here. The error is logged so the remaining keys are
            ' still mapped.
            Dim hotkey As DMVBLibB.HotkeyModel = GetActionAndSetKey(lActions(vActionName), vKey)
            If hotkey IsNot Nothing Then
                ' adjusts for changed key mappings
                lHotkeys.RemoveHotkey(vKey)
                lHotkeys.AddHotkey(hotkey)
            End If
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Function

    Private Function GetActionAndSetKey(vAction As DMVBLibB.ActionModel, vKey As String) As DMVBLibB.HotkeyModel
        Try
            ' Default and current key are set alike. Nothing is returned on failure, which
            ' AddNativeHotkey skips.
            Dim retval = New DMVBLibB.HotkeyModel(vAction) With {.DefaultKey = vKey, .HotKey = vKey}
            Return retval
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "Excel" if the current version is at least 2013. Otherwise, returns "Microsoft Excel".
    ''' </summary>
    Public Function GetExcelMainCaption() As String
        Try
            If Not DMVBLibB.VersionUtility.IsVersionEqualOrNewerThan2013(HostApp.Version) Then
                Return "Microsoft Excel"
            End If
        Catch
            ' On error the newer caption "Excel" is returned.
            EvtaTra.Utilities.Logger.LogError(Err.Description)
        End Try
        Return "Excel"
    End Function

#End Region 'Misc Procs

End Module
