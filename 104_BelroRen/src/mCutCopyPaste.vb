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
            Return New DMVBLibB.HotkeyModel(vAction) With {.DefaultKey = vKey, .HotKey = vKey}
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

#Region "DM Cut, Copy And Paste"
    Private gCopySource As Excel.Range  'the range cut or copied, until it is pasted (a cut once)
    Private gIsCut As Boolean

    ''' <summary>
    ''' Takes the selection, with its cells' links, for a paste (vCut: moved by the paste).
    ''' </summary>
    Public Sub DMCutCopy(vCut As Boolean)
        On Error GoTo ErrHandler
        gCopySource = HostApp.Selection
        gIsCut = vCut
        gCopyRowCount = gCopySource.Rows.Count
        gCopyColCount = gCopySource.Columns.Count
        gLinkMap = New cLinkMap
        gLinkMap.Load(gCopySource)
        gHaveLinkMap = True
        Exit Sub
ErrHandler:
        HandleUIError()
    End Sub

    ''' <summary>
    ''' Pastes what was cut or copied at the active cell, its cells' links with it; a cut range is
    ''' moved (its cells and links leave it) and can be pasted once.
    ''' </summary>
    Public Sub DMPaste()
        On Error GoTo ErrHandler
        If gCopySource Is Nothing Then Exit Sub
        PasteAt(HostApp.ActiveCell)
        Exit Sub
ErrHandler:
        HandleUIError()
    End Sub

    Private Sub PasteAt(vDestination As Excel.Range)
        If gIsCut Then
            gCopySource.Cut(Destination:=vDestination)
        Else
            gCopySource.Copy(Destination:=vDestination)
        End If
        If gHaveLinkMap Then gLinkMap.Apply(vDestination, gIsCut)
        If gIsCut Then
            gCopySource = Nothing
            gHaveLinkMap = False
        End If
    End Sub

    ''' <summary>
    ''' Inserts cells the size of what was cut or copied at the active cell (the cells below move
    ''' down) and pastes it there.
    ''' </summary>
    Public Sub DMInsertCopiedCells()
        On Error GoTo ErrHandler
        If gCopySource Is Nothing Then Exit Sub
        Dim lDestination As Excel.Range = HostApp.ActiveCell.Resize(gCopyRowCount, gCopyColCount)
        lDestination.Insert(Shift:=Excel.XlInsertShiftDirection.xlShiftDown)
        PasteAt(HostApp.ActiveCell)
        Exit Sub
ErrHandler:
        HandleUIError()
    End Sub

    ''' <summary>Copies the selection as a picture, as it shows on screen.</summary>
    Public Sub DMCopyPicture()
        On Error GoTo ErrHandler
        HostApp.Selection.CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlPicture)
        Exit Sub
ErrHandler:
        HandleUIError()
    End Sub

    ''' <summary>
    ''' Excel's fill of the selection (vDirection "Up", "Down", "Left" or "Right"; a single cell is
    ''' filled from its neighbour), the links of the filled-from row or column going with it.
    ''' </summary>
    Public Sub DMFill(vDirection As String)
        On Error GoTo ErrHandler
        Dim lRng As Excel.Range = HostApp.Selection
        If lRng.Cells.Count = 1 Then HandleSingleCellFillRange(lRng, vDirection)
        Dim lEdge As Excel.Range
        Dim lCount As Integer, lRowStep As Integer, lColStep As Integer
        Select Case vDirection
            Case "Up"
                lRng.FillUp()
                lEdge = lRng.Offset(lRng.Rows.Count - 1, 0).Resize(1) : lCount = lRng.Rows.Count : lRowStep = -1
            Case "Down"
                lRng.FillDown()
                lEdge = lRng.Resize(1) : lCount = lRng.Rows.Count : lRowStep = 1
            Case "Left"
                lRng.FillLeft()
                lEdge = lRng.Offset(0, lRng.Columns.Count - 1).Resize(ColumnSize:=1) : lCount = lRng.Columns.Count : lColStep = -1
            Case Else
                lRng.FillRight()
                lEdge = lRng.Resize(ColumnSize:=1) : lCount = lRng.Columns.Count : lColStep = 1
        End Select
        Dim lMap As New cLinkMap
        lMap.Load(lEdge)
        For i = 1 To lCount - 1
            lMap.Apply(lEdge.Offset(i * lRowStep, i * lColStep), False)
        Next
        Exit Sub
ErrHandler:
        HandleUIError()
    End Sub

    ''' <summary>
    ''' Excel's Move or Copy dialog for the active sheet; a sheet that lands in another workbook
    ''' takes its cells' links with it (a moved one leaves none behind).
    ''' </summary>
    Public Sub DMMoveSheet()
        On Error GoTo ErrHandler
        Dim lSheet As Excel.Worksheet = HostApp.ActiveSheet
        Dim lWkb As Excel.Workbook = lSheet.Parent
        Dim lSheetName As String = lSheet.Name
        Dim lCells = mStore.LinkedCells(lWkb, lSheet.Cells)
        Dim lData As New List(Of String)
        For Each lCell In lCells
            Dim lItem = mStore.LinkDataForCell(lCell, False)
            lData.Add(lItem.DocDefnIndexData & lItem.LinkXMLEncrypted)
        Next
        If Not HostApp.Dialogs(Excel.XlBuiltInDialog.xlDialogWorkbookMove).Show() Then Exit Sub
        Dim lNewSheet As Excel.Worksheet = HostApp.ActiveSheet
        If lNewSheet.Parent Is lWkb Then Exit Sub
        Dim lStayed = False
        For Each wks As Excel.Worksheet In lWkb.Worksheets
            If wks.Name = lSheetName Then lStayed = True
        Next
        For i = 0 To lCells.Count - 1
            mStore.SetLinkDataForCell(lNewSheet.Range(lCells(i).Address(False, False)), lData(i))
        Next
        If Not lStayed Then mStore.CleanUpLinkingMetaData(lWkb)
        Exit Sub
ErrHandler:
        HandleUIError()
    End Sub
#End Region 'DM Cut, Copy And Paste

End Module
