' The commands of Dispatcher.ExportsAndCharts.vb and Dispatcher.vb: each hands on to the product
' that holds it (TalviDex through FastTrackDispatcher, TalnoNia through PresLinkDispatcher, GaldaTro
' and the VB library directly) inside an iDMState, as the commands of DispatcherBase.vb do.

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports DMVBLibB

Partial Public Class DispatcherBase

    ' --- overridden in Dispatcher.ExportsAndCharts.vb ---
    Public Overridable Sub UpdateMyColorToggle5Popup()
        ' Each of the twelve Update...Popup commands here hands two strings to
        ' UpdateFastTrackTogglePopup. The first is its own name, which becomes the popup id and
        ' the suffix of the setting key. The second is the FastTrack toggle whose menu fills the
        ' popup. This one stores FastTrack's "MyColorToggle5" menu under dmSettingPrefix &
        ' "UpdateMyColorToggle5Popup".
        UpdateFastTrackTogglePopup("UpdateMyColorToggle5Popup", "MyColorToggle5")
    End Sub

    Public Overridable Sub UpdateLeftIndentTogglePopup()
        ' The toggle name does not follow the command name here: the left indent popup reads
        ' "IndentToggle", with no "Left" in it, while the right indent popup reads
        ' "RightIndentToggle".
        UpdateFastTrackTogglePopup("UpdateLeftIndentTogglePopup", "IndentToggle")
    End Sub

    Public Overridable Sub UpdateRightIndentTogglePopup()
        UpdateFastTrackTogglePopup("UpdateRightIndentTogglePopup", "RightIndentToggle")
    End Sub

    Public Overridable Sub UpdateRowHeightTogglePopup()
        UpdateFastTrackTogglePopup("UpdateRowHeightTogglePopup", "RowHeightToggle")
    End Sub

    Public Overridable Sub UpdateColumnWidthTogglePopup()
        ' Column width reads the shortened toggle name "ColWidthToggle", so a rename of the
        ' command leaves the toggle it reads unchanged.
        UpdateFastTrackTogglePopup("UpdateColumnWidthTogglePopup", "ColWidthToggle")
    End Sub

    Public Overridable Sub UpdateMyTableStyleToggle1Popup()
        UpdateFastTrackTogglePopup("UpdateMyTableStyleToggle1Popup", "MyTableStyleToggle1")
    End Sub

    Public Overridable Sub UpdateMyTableStyleToggle2Popup()
        UpdateFastTrackTogglePopup("UpdateMyTableStyleToggle2Popup", "MyTableStyleToggle2")
    End Sub

    Public Overridable Sub UpdateMyTableStyleToggle3Popup()
        UpdateFastTrackTogglePopup("UpdateMyTableStyleToggle3Popup", "MyTableStyleToggle3")
    End Sub

    Public Overridable Sub UpdateMyTableStyleToggle4Popup()
        UpdateFastTrackTogglePopup("UpdateMyTableStyleToggle4Popup", "MyTableStyleToggle4")
    End Sub

    Public Overridable Sub UpdateMyTableStyleToggle5Popup()
        UpdateFastTrackTogglePopup("UpdateMyTableStyleToggle5Popup", "MyTableStyleToggle5")
    End Sub

    Public Overridable Sub UpdateEveryOtherRowTogglePopup()
        ' The alternating-row popup reads "RowStyleToggle1" and the alternating-column popup reads
        ' "ColumnStyleToggle1", not names built from the command.
        UpdateFastTrackTogglePopup("UpdateEveryOtherRowTogglePopup", "RowStyleToggle1")
    End Sub

    Public Overridable Sub UpdateEveryOtherColumnTogglePopup()
        UpdateFastTrackTogglePopup("UpdateEveryOtherColumnTogglePopup", "ColumnStyleToggle1")
    End Sub

    ''' <summary>
    ''' ShowLesson, EditStdTags, AddToChartGallery, CleanUpChartGalleryNames,
    ''' ResizeChartToCurrentSpace and InsertActiveGraph only log an error through
    ''' LogCommandWithoutLogic and leave the workbook as it is.
    ''' </summary>
    Public Overridable Sub ShowLesson()
        LogCommandWithoutLogic("ShowLesson")
    End Sub

    Public Overridable Function CustomSmartCycleInfo() As Object
        Dim st As New iDMState
        ' The result is assigned to the function name rather than returned, so st.Dispose still
        ' runs after the value has been taken. A Return on this line would leave the function
        ' before Dispose.
        CustomSmartCycleInfo = FastTrackDispatcher.CustomSmartCycleInfo()
        st.Dispose()
    End Function

    ''' <summary>
    ''' Both numbers go to FastTrack unchanged; which custom cycle and which style they select is
    ''' decided there.
    ''' </summary>
    Public Overridable Sub ApplySmartCycleStyle(ByVal vCustomSmartCycleNum As Integer, ByVal vStyleNum As Integer)
        Dim st As New iDMState
        FastTrackDispatcher.ApplySmartCycleStyle(vCustomSmartCycleNum, vStyleNum)
        st.Dispose()
    End Sub

    Public Overridable Sub ExportSheet()
        ' ExportSheet goes to FastTrack with no iDMState around it, unlike the FastTrack commands
        ' beside it.
        FastTrackDispatcher.ExportSheet()
    End Sub

    Public Overridable Sub FootnoteSuperscript()
        Dim st As New iDMState
        FastTrackDispatcher.FootnoteSuperscript()
        st.Dispose()
    End Sub

    Public Overridable Sub NewWorkbook()
        Dim st As New iDMState
        ' Workbooks.Add with no argument gives Excel's default blank workbook.
        HostApp.Workbooks.Add()
        st.Dispose()
    End Sub

    Public Overridable Sub EditStdTags()
        LogCommandWithoutLogic("EditStdTags")
    End Sub

    Public Overridable Sub ExportByName()
        Dim st As New iDMState
        ' Like most PresLink commands in this file, ExportByName takes no argument and hands on to
        ' PresLinkDispatcher's method of the same name inside an iDMState.
        PresLinkDispatcher.ExportByName()
        st.Dispose()
    End Sub

    Public Overridable Sub NewWorkbookTemplate()
        ' A new workbook on the active PresLink template's Book.xltx; without one, a plain new workbook.
        Dim st As New iDMState
        ' With templates folder P and active template A, the file looked for is P\A\Book.xltx,
        ' built by Path.Combine so the separators come out right.
        Dim lTemplate As String = System.IO.Path.Combine(oDMVBLib.iFileLocations(False).PresLinkLocalTemplatesPath, oDMVBLib.iProduct().ActiveTemplateName(), "Book.xltx")
        ' Only an existing file is used. A missing template folder or a missing Book.xltx both
        ' fall back to the plain workbook, instead of handing Workbooks.Add a path it cannot open.
        If System.IO.File.Exists(lTemplate) Then
            ' Given a template path, Excel creates a new unsaved workbook based on it rather than
            ' opening the .xltx itself.
            HostApp.Workbooks.Add(lTemplate)
        Else
            HostApp.Workbooks.Add()
        End If
        st.Dispose()
    End Sub

    Public Overridable Sub AddToChartGallery()
        LogCommandWithoutLogic("AddToChartGallery")
    End Sub

    Public Overridable Sub EditChartGallery()
        Dim st As New iDMState
        PresLinkDispatcher.EditChartGallery()
        st.Dispose()
    End Sub

    Public Overridable Sub EditSettings()
        Dim st As New iDMState
        PresLinkDispatcher.EditSettings()
        st.Dispose()
    End Sub

    Public Overridable Sub ShowPresLinkHelp()
        Dim st As New iDMState
        PresLinkDispatcher.ShowPresLinkHelp()
        st.Dispose()
    End Sub

    Public Overridable Sub SheetPrintAreaToPPT()
        Dim st As New iDMState
        PresLinkDispatcher.SheetPrintAreaToPPT()
        st.Dispose()
    End Sub

    Public Overridable Sub BookPrintAreaToPPT()
        Dim st As New iDMState
        PresLinkDispatcher.BookPrintAreaToPPT()
        st.Dispose()
    End Sub

    Public Overridable Sub SheetPrintAreaToPPTEmb()
        Dim st As New iDMState
        PresLinkDispatcher.SheetPrintAreaToPPTEmb()
        st.Dispose()
    End Sub

    Public Overridable Sub BookPrintAreaToPPTEmb()
        Dim st As New iDMState
        PresLinkDispatcher.BookPrintAreaToPPTEmb()
        st.Dispose()
    End Sub

    Public Overridable Sub QuickGrab()
        Dim st As New iDMState
        PresLinkDispatcher.QuickGrab()
        st.Dispose()
    End Sub

    Public Overridable Sub CleanUpChartGalleryNames()
        LogCommandWithoutLogic("CleanUpChartGalleryNames")
    End Sub

    Public Overridable Sub SendXLChartToWordAsPicture()
        Dim st As New iDMState
        PresLinkDispatcher.SendXLChartToWordAsPicture()
        st.Dispose()
    End Sub

    Public Overridable Sub QuickGrabWord()
        Dim st As New iDMState
        PresLinkDispatcher.QuickGrabWord()
        st.Dispose()
    End Sub

    Public Overridable Sub BuildWordTable()
        Dim st As New iDMState
        PresLinkDispatcher.BuildWordTable()
        st.Dispose()
    End Sub

    Public Overridable Sub BuildTabbedTable()
        Dim st As New iDMState
        PresLinkDispatcher.BuildTabbedTable()
        st.Dispose()
    End Sub

    Public Overridable Sub SendXLRangeToPPTAsPPTTable()
        ' SendXLRangeToPPTAsPPTTable calls PresLink without an iDMState, as most of the PowerPoint
        ' sends in the PresLinkXL commands do.
        PresLinkDispatcher.SendXLRangeToPPTAsPPTTable()
    End Sub

    Public Overridable Sub SendToPPTAsWordTable()
        Dim st As New iDMState
        PresLinkDispatcher.SendToPPTAsWordTable()
        st.Dispose()
    End Sub

    Public Overridable Sub PickStandardChartType()
        Dim st As New iDMState
        PresLinkDispatcher.PickStandardChartType()
        st.Dispose()
    End Sub

    Public Overridable Sub ResizeChartToCurrentSpace()
        LogCommandWithoutLogic("ResizeChartToCurrentSpace")
    End Sub

    ''' <summary>
    ''' The active chart takes the export size of the settings (ExportWidth, ExportHeight and
    ''' ExportUnits, the names Word's add-in gives its export sizing too), as for PowerPoint.
    ''' </summary>
    Public Overridable Sub ResizeChartToWordPL()
        Dim st As New iDMState
        ' This is the very call ResizeChartToPPTPL makes, so the Word and PowerPoint commands size
        ' a chart the same way.
        PresLinkDispatcher.ResizeChartToPPTPL()
        st.Dispose()
    End Sub

    ' --- overridden in Dispatcher.vb ---
    ''' <summary>
    ''' The admin menus show while the user works at the administrator's access level.
    ''' </summary>
    Public Overridable Sub UpdateIsAdmin()
        Dim st As New iDMState
        ' Admin is read from the product on each call, so the stored setting follows the current
        ' access level rather than a value kept here.
        SettingsMgr.SetSetting(dmSettingIsAdmin, oDMVBLib.iProduct().Admin)
        st.Dispose()
    End Sub

    Public Overridable Function RunDMMacro(vIndex As Object, vVar As Object) As Object
        ' A DM macro is FastTrack's macro of that number; it returns nothing.
        Dim st As New iDMState
        ' vIndex is an Object and goes to FastTrack as it is, so any check of its type or range
        ' happens there.
        FastTrackDispatcher.RunMacro(vIndex)
        st.Dispose()
        Return Nothing
    End Function

    Public Overridable Sub ShowHotKeyManager()
        Dim st As New iDMState
        ' HostApp.Hwnd is the handle of Excel's main window, given to the hot key manager with the
        ' call.
        oDMVBLib.ShowHotKeyManager(HostApp.Hwnd)
        st.Dispose()
    End Sub

    Public Overridable Sub DMUndo()
        ' The undo and redo commands fetch the library's undo object through iUndoRedo(False) on
        ' every call and run without an iDMState. CaptureGenericUndo hands on the range together
        ' with the name shown for the undo step.
        oDMXLLib.iUndoRedo(False).DMUndo()
    End Sub

    Public Overridable Sub DMRedo()
        oDMXLLib.iUndoRedo(False).DMRedo()
    End Sub

    Public Overridable Sub SetDMUndo()
        oDMXLLib.iUndoRedo(False).SetDMUndo()
    End Sub

    Public Overridable Sub SetGenericUndo()
        oDMXLLib.iUndoRedo(False).SetGenericUndo()
    End Sub

    Public Overridable Sub CaptureGenericUndo(vGenericRange As Excel.Range, vUndoRedoDisplayName As String)
        oDMXLLib.iUndoRedo(False).CaptureGenericUndo(vGenericRange, vUndoRedoDisplayName)
    End Sub

    Public Overridable Sub ToggleAutoColor()
        Dim st As New iDMState
        oDMXLLib.iAutoColor(False).ToggleAutoColorOn()
        st.Dispose()
    End Sub

    Public Overridable Sub DMOnEntry()
        Dim st As New iDMState
        ' TryCast gives Nothing when the selection is not a cell range, such as a selected chart
        ' or shape, and that Nothing is passed on as it is.
        oDMXLLib.iAutoColor(False).AutoColorOnEntry(TryCast(HostApp.Selection, Excel.Range))
        st.Dispose()
    End Sub

    Public Overridable Sub FL2AutoColor()
        ' The cells a formula library formula was just entered in are coloured as an entry is.
        Dim st As New iDMState
        ' This is the same call as DMOnEntry, so a formula-library insert and a typed entry are
        ' coloured alike.
        oDMXLLib.iAutoColor(False).AutoColorOnEntry(TryCast(HostApp.Selection, Excel.Range))
        st.Dispose()
    End Sub

    Public Overridable Sub RunAutoColor()
        Dim st As New iDMState
        ' This differs from DMOnEntry only in calling AutoColorRange. The selection goes through
        ' the same TryCast, so a non-range selection again arrives as Nothing.
        oDMXLLib.iAutoColor(False).AutoColorRange(TryCast(HostApp.Selection, Excel.Range))
        st.Dispose()
    End Sub

    ''' <summary>
    ''' FastTrack's toolbar is its group on the ribbon, shown or hidden as the tool pack's is
    ''' (ToggleToolPackToolbar).
    ''' </summary>
    Public Overridable Sub ToggleToolbar()
        Dim st As New iDMState
        ' The group id is dmSettingPrefix & dmProductNamesFastTrack, and the stored key adds
        ' ".Visible" to it.
        Dim lGroupId As String = dmSettingPrefix & dmProductNamesFastTrack
        Dim lVisible As Object = Nothing
        SettingsMgr.GetSetting(lGroupId & ".Visible", lVisible)
        ' True becomes False and False becomes True. A missing setting, with lVisible still
        ' Nothing, also becomes False, so the first toggle on a fresh profile stores False.
        SettingsMgr.SetSetting(lGroupId & ".Visible", lVisible IsNot Nothing AndAlso Not CBool(lVisible))
        ' HandlePopupUpdating is called after the setting is written, with the product code name
        ' rather than the product name.
        HandlePopupUpdating(lGroupId, dmProductCodeNamesFastTrack)
        st.Dispose()
    End Sub

    Public Overridable Sub ShowFastTrackExamplesWorkbook()
        Dim st As New iDMState
        ' The call is UpdateSpreadsheetAndModelingToolExamples; what it opens or updates is up to
        ' FastTrack.
        FastTrackDispatcher.UpdateSpreadsheetAndModelingToolExamples()
        st.Dispose()
    End Sub

    Public Overridable Sub ShowFastTrackUserSettings()
        Dim st As New iDMState
        FastTrackDispatcher.ShowUserSettings()
        st.Dispose()
    End Sub

    Public Overridable Sub ShowFastTrackHelp()
        Dim st As New iDMState
        ' Help goes through OnlineAssistantConnector keyed by the FastTrack product name, and the
        ' 0 is passed as is.
        OnlineAssistantConnector.DoSpawnHelp(dmProductNamesFastTrack, 0)
        st.Dispose()
    End Sub

    ''' <summary>
    ''' SmartCopyRight, SmartCopyDown, the SmartFormula and SmartFill commands, SmartPrecedents,
    ''' SmartDependents, AddBookmark and RunAudit take no argument. Each hands on to
    ''' FastTrackDispatcher's method of the same name inside an iDMState.
    ''' </summary>
    Public Overridable Sub SmartCopyRight()
        Dim st As New iDMState
        FastTrackDispatcher.SmartCopyRight()
        st.Dispose()
    End Sub

    Public Overridable Sub RunAudit()
        Dim st As New iDMState
        FastTrackDispatcher.RunAudit()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Brings up the workstation through its API, as LEO's ACTIVATE_FENDEMEX does; a workstation
    ''' that does not run is logged.
    ''' </summary>
    Public Overridable Sub LaunchBelreVo()
        ' Any exception, from getting the reference through to activating, is caught and logged
        ' with its message only, so the command never throws to its caller.
        Try
            Dim lWorkstation As BelreVo.Interop.BelreVo_API.IBelreVo4 = Nothing
            ' lWorkstation starts as Nothing and is given to RenewFendemexReference with dmCompany
            ' to obtain the API object. If it is still Nothing afterwards, the next line raises a
            ' NullReferenceException that the Catch logs.
            BelreVo.Utilities.Atlas.FendemexApi.RenewFendemexReference(lWorkstation, dmCompany)
            lWorkstation.ActivateFENDEMEX()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("LaunchBelreVo: " & ex.Message)
        End Try
    End Sub

    Public Overridable Sub InsertActiveGraph()
        LogCommandWithoutLogic("InsertActiveGraph")
    End Sub

    Public Overridable Sub SmartCopyDown()
        Dim st As New iDMState
        FastTrackDispatcher.SmartCopyDown()
        st.Dispose()
    End Sub

    Public Overridable Sub SmartFormulaTranspose()
        Dim st As New iDMState
        FastTrackDispatcher.SmartFormulaTranspose()
        st.Dispose()
    End Sub

    Public Overridable Sub SmartFormulaColumnSpacing()
        Dim st As New iDMState
        FastTrackDispatcher.SmartFormulaColumnSpacing()
        st.Dispose()
    End Sub

    Public Overridable Sub SmartFormulaRowSpacing()
        Dim st As New iDMState
        FastTrackDispatcher.SmartFormulaRowSpacing()
        st.Dispose()
    End Sub

    Public Overridable Sub SmartFillDates()
        Dim st As New iDMState
        FastTrackDispatcher.SmartFillDates()
        st.Dispose()
    End Sub

    Public Overridable Sub SmartFillNumbers()
        Dim st As New iDMState
        FastTrackDispatcher.SmartFillNumbers()
        st.Dispose()
    End Sub

    Public Overridable Sub SmartPrecedents()
        Dim st As New iDMState
        FastTrackDispatcher.SmartPrecedents()
        st.Dispose()
    End Sub

    Public Overridable Sub SmartDependents()
        Dim st As New iDMState
        FastTrackDispatcher.SmartDependents()
        st.Dispose()
    End Sub

    Public Overridable Sub AddBookmark()
        Dim st As New iDMState
        FastTrackDispatcher.AddBookmark()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds a FastTrack toggle's popup (vDynamicMenuFunctionName, also the suffix of its setting
    ''' key, as in UpdateColorSettingsExcelDynamicMenu) from the toggle vToggleName of the user
    ''' settings.
    ''' </summary>
    Private Sub UpdateFastTrackTogglePopup(vDynamicMenuFunctionName As String, vToggleName As String)
        Dim st As New iDMState
        ' HandlePopupUpdating gets the menu function name and the fixed "FastTrack" string before
        ' the new menu is written to the settings.
        HandlePopupUpdating(vDynamicMenuFunctionName, "FastTrack")
        ' For example, the pair ("UpdateRowHeightTogglePopup", "RowHeightToggle") stores
        ' FastTrack's menu for RowHeightToggle under dmSettingPrefix &
        ' "UpdateRowHeightTogglePopup".
        SettingsMgr.SetSetting(dmSettingPrefix & vDynamicMenuFunctionName, FastTrackDispatcher.ToggleMenu(vToggleName))
        st.Dispose()
    End Sub

    ''' <summary>
    ''' A command whose logic no part of the program holds: it is logged and does nothing.
    ''' </summary>
    Private Sub LogCommandWithoutLogic(vCommand As String)
        ' The entry is logged as an error with the command name at its front, so each use of such
        ' a command leaves a trace in the log.
        EvtaTra.Utilities.Logger.LogError(vCommand & ": no part of the program holds this command's logic.")
    End Sub

End Class
