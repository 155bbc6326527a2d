Option Explicit On

Imports DMVBLibB
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop.Word
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' The members that iGlobal overrides (each run on an STA thread, a failure logged). The captions
''' come from mMenus; the customization hooks (NoDM, OnDM, Suppress, Hide) answer the user's
''' settings of their names, "no customization" while unset. Word tables, texts, pictures and
''' embedded objects linked to Excel are mWordLink's, their formats mWordDLL's; the colours apply to
''' the selection; settings are the director's (mPL.ReadSetting). The members whose logic is in no
''' file (the embedded tables' arguments, PowerPoint, the windows left out of the build, macros,
''' the text check) raise NotImplementedException, which iGlobal logs.
''' </summary>
Partial Public Class iGlobalBase

    ''' <summary>
    ''' The menus are the ribbon's, which keeps their state and takes them away (as PowerPoint's
    ''' add-in's DMMenuState); building them takes the last colours used from the settings.
    ''' </summary>
    Public Overridable Sub CreateDMMenus()
        mMenus.CreateDMMenus()
    End Sub

    Public Overridable Sub DeleteDMMenus()
    End Sub

    Public Overridable Sub DMMenuState()
    End Sub

    Public Overridable Function GetLinkedItems(vSelection As Word.Selection) As Object
        Return LinkedItemsInSel(vSelection)
    End Function

    Public Overridable Function LinkedItemsInSel(Optional vSel As Word.Selection = Nothing, Optional vLoad As Boolean = False, Optional vLoadEmptyIfNone As Boolean = False, Optional ByRef rLoadedEmpty As Boolean = False, Optional vOnlyTextTables As Boolean = False, Optional vEvenIfNoLinks As Boolean = False, Optional vHTTPOnly As Boolean = False, Optional vWarn As Boolean = False, Optional vPrompt As Boolean = False, Optional vForceUnlinkIfUnchecked As Boolean = False, Optional ByRef rCancel As Boolean = False) As iCollection
        If vSel Is Nothing Then vSel = mDOM.HostApp.Selection
        Dim lItems As iCollection = mWordLink.LinkedItems(vSel.Document, vSel.Tables, vSel.Range)
        If lItems.Count = 0 AndAlso vLoadEmptyIfNone Then rLoadedEmpty = True
        Return lItems
    End Function

    Public Overridable Function QuickSendPPT(vFromPPT As Boolean, Optional vAutoKillBMs As Boolean = False, Optional vAskedReScaling As Boolean = False, Optional vRestoreFullScale As Boolean = False, Optional vOKToReplaceSel As Boolean = False) As Integer
        Throw New NotImplementedException("QuickSendPPT: no file holds the Word linking engine")
    End Function

    ''' <summary>
    ''' The Excel selection imported as the destination type asked for (a cell's text, an embedded
    ''' sheet, chart or graph); unchanged, as a picture of the range or chart.
    ''' </summary>
    Public Overridable Function QuickGrab(vFromXL As Boolean, Optional vNameToUse As String = "", Optional vAutoKillBMs As Boolean = False, Optional vAskedReScaling As Boolean = False, Optional vRestoreFullScale As Boolean = False, Optional vOKToReplaceSel As Boolean = False, Optional vForceShapeType As Integer = 0) As Integer
        Select Case vForceShapeType
            Case DMVBLibB.mConst.dmDestText : Return LinkText(vNameToUse, mWordLink.gcDestTypeText)
            Case DMVBLibB.mConst.dmDestEmbXLS : Return ImportXLRangeAsXLS(vFromXL, vNameToUse)
            Case DMVBLibB.mConst.dmDestEmbXLC : Return ImportXLRangeAsXLC(vFromXL, vNameToUse, vOKToReplaceSel)
            Case DMVBLibB.mConst.dmDestMSGraph : Return ImportXLRangeAsMSGraph(vFromXL, vNameToUse)
        End Select
        If TypeOf mXLA.GetXL(False)?.Selection Is Microsoft.Office.Interop.Excel.Range Then ImportTableFromXLAsPicture() Else ImportChartFromXLAsPicture()
        Return 1
    End Function

    ''' <summary>The range selected in Excel, linked as its picture at the Word selection.</summary>
    Public Overridable Sub ImportTableFromXLAsPicture()
        mWordLink.LinkSelectionAsPicture(False)
    End Sub

    ''' <summary>The chart active in Excel, linked as its picture at the Word selection.</summary>
    Public Overridable Sub ImportChartFromXLAsPicture()
        mWordLink.LinkSelectionAsPicture(True)
    End Sub

    Public Overridable Sub ImportCellFromXLAsText()
        LinkText("", mWordLink.gcDestTypeText)
    End Sub

    Public Overridable Function BuildWordTable(vFromXL As Boolean, Optional vAutoKillBMs As Boolean = False, Optional vNameToUse As String = "", Optional vOKToReplaceSel As Boolean = False, Optional vForPPT As Boolean = False, Optional ByRef rSrcLMVar As Object = Nothing, Optional ByRef rTableWidthPixels As Integer = 0, Optional ByRef rTableHeightPixels As Integer = 0) As Integer
        ' The Excel range that is selected, linked into the Word table the selection is in (an
        ' unlinked one, or a linked one when it may be replaced), else into a new table there.
        Dim lXL As Object = mXLA.GetXL(False)
        If lXL Is Nothing Then Return 0
        Dim lRange As Object = lXL.Selection
        If Not TypeOf lRange Is Microsoft.Office.Interop.Excel.Range Then Return 0
        Dim lDoc As Word.Document = mDOM.HostApp.ActiveDocument
        Dim lSel As Word.Selection = mDOM.HostApp.Selection
        Dim lTable As Word.Table = SafeWordCalls.TryGetFirstSelectedTable(lSel)
        If lTable IsNot Nothing AndAlso Not vOKToReplaceSel AndAlso mWordLink.LoadLink(lDoc, lTable) IsNot Nothing Then lTable = Nothing
        If lTable Is Nothing Then lTable = lDoc.Tables.Add(lSel.Range, lRange.Rows.Count, lRange.Columns.Count)
        Dim lXLTable As New cXLTable With {.WordTable = New cWordTable}
        lXLTable.Load(lRange)
        lXLTable.WordTable.Init(lTable, mWordLink.LoadSkipRule(lDoc, lTable))
        lXLTable.WordTable.Paste(lXLTable)
        Dim lSrcLM As iSrcLM = mWordLink.NewSrcLM(lRange, vNameToUse, mWordLink.gcDestTypeWordTable)
        mWordLink.SaveLink(lDoc, lTable, lSrcLM)
        rSrcLMVar = lSrcLM
        Return 1
    End Function

    Public Overridable Function BuildTabbedTable(vFromXL As Boolean, Optional vAutoKillBMs As Boolean = False, Optional vNameToUse As String = "", Optional vOKToReplaceSel As Boolean = False, Optional vForPPT As Boolean = False) As Integer
        Return LinkText(vNameToUse, mConst.dmDestTypeTabbedTable)
    End Function

    ''' <summary>
    ''' The Excel range that is selected (a cell's text, or a tabbed table of the range) put at the
    ''' Word selection in its place, and linked.
    ''' </summary>
    Private Function LinkText(ByVal vNameToUse As String, ByVal vDestType As String) As Integer
        Dim lXL As Object = mXLA.GetXL(False)
        If lXL Is Nothing Then Return 0
        Dim lRange As Object = lXL.Selection
        If Not TypeOf lRange Is Microsoft.Office.Interop.Excel.Range Then Return 0
        If vDestType <> mConst.dmDestTypeTabbedTable Then lRange = lRange.Cells(1, 1)
        Dim lItem As New cLinkObject With {.SrcLM = mWordLink.NewSrcLM(lRange, vNameToUse, vDestType), .TextRange = mDOM.HostApp.Selection.Range, .DestType = DMVBLibB.mConst.dmDestText}
        mWordLink.PutText(mDOM.HostApp.ActiveDocument, lItem, mWordLink.SourceText(lRange, vDestType))
        Return 1
    End Function

    Public Overridable Sub CheckLinkedText()
        Throw New NotImplementedException("CheckLinkedText: what the text check compares and reports is in no file")
    End Sub

    Public Overridable Sub ImportByName()
        Throw New NotImplementedException("ImportByName: no file holds the Word linking engine")
    End Sub

    Public Overridable Sub ChangeTableProps(vTable As Word.Table, vStetRowsAtTop As Integer, vStetRowsAtBottom As Integer, vStetBlankRows As Boolean, vStetBlankCols As Boolean, Optional vOtherProps As Object = Nothing)
        Dim lRule As New cSkipRule With {.StetRowsAtTop = vStetRowsAtTop, .StetRowsAtBottom = vStetRowsAtBottom, .StetBlankRows = vStetBlankRows, .StetBlankCols = vStetBlankCols}
        mWordLink.SaveSkipRule(mDOM.HostApp.ActiveDocument, vTable, lRule)
    End Sub

    Public Overridable Sub FetchTableProps(vTable As Word.Table, ByRef rStetRowsAtTop As Integer, ByRef rStetRowsAtBottom As Integer, ByRef rStetBlankRows As Boolean, ByRef rStetBlankCols As Boolean, Optional ByRef rOtherProps As Object = Nothing)
        Dim lRule As cSkipRule = mWordLink.LoadSkipRule(mDOM.HostApp.ActiveDocument, vTable)
        rStetRowsAtTop = lRule.StetRowsAtTop
        rStetRowsAtBottom = lRule.StetRowsAtBottom
        rStetBlankRows = lRule.StetBlankRows
        rStetBlankCols = lRule.StetBlankCols
    End Sub

    Public Overridable Sub ViewSource()
        For Each lItem As cLinkObject In LinkedItemsInSel()
            ViewSourceForLinkObject(lItem)
            Exit For
        Next
    End Sub

    Public Overridable Sub ViewSourceForLinkObject(vLinkObject As cLinkObject)
        ' The source's workbook is opened in Excel (when it is not open there), its range selected
        ' and Excel shown.
        Dim lRange As Object = mWordLink.SourceRange(vLinkObject.SrcLM)
        lRange.Worksheet.Activate()
        lRange.Select()
        lRange.Application.Visible = True
    End Sub

    Public Overridable Sub UpdateShape()
        UpdateLinks(LinkedItemsInSel())
    End Sub

    Public Overridable Function UpdateAllSilent()
        Return UpdateLinks(LinkedItemsInDoc())
    End Function

    Public Overridable Sub UpdateAll()
        UpdateLinks(LinkedItemsInDoc())
    End Sub

    ''' <summary>
    ''' Brings each linked item up to date from its source; a failure is logged and the others go
    ''' on. Returns how many were updated.
    ''' </summary>
    Friend Function UpdateLinks(ByVal vItems As iCollection) As Integer
        Dim lOKs As Integer
        Dim lDoc As Word.Document = mDOM.HostApp.ActiveDocument
        For Each lItem As cLinkObject In vItems
            Try
                mWordLink.UpdateLink(lDoc, lItem)
                lOKs += 1
            Catch ex As Exception
                Logger.LogError("Updating the linked item " & lItem.GetUID() & " failed", ex)
            End Try
        Next
        Return lOKs
    End Function

    Public Overridable Sub Unlink()
        Dim lDoc As Word.Document = mDOM.HostApp.ActiveDocument
        For Each lItem As cLinkObject In LinkedItemsInSel()
            mWordLink.RemoveLink(lDoc, lItem)
        Next
    End Sub

    Public Overridable Sub ShapeFlip()
        Throw New NotImplementedException("ShapeFlip: no file holds the Word linking engine")
    End Sub

    ''' <summary>
    ''' Each picture selected takes the width of the page's text column, its height in proportion;
    ''' a narrower one grows only when the user's setting says so (ScaleUpToFit).
    ''' </summary>
    Public Overridable Sub ScaleShapeToFit()
        Dim lWidth As Single = mDOM.HostApp.ActiveDocument.PageSetup.TextColumns.Width
        For Each lShape As Word.InlineShape In mDOM.HostApp.Selection.InlineShapes
            If lShape.Width < lWidth AndAlso Not CBool(mPL.ReadSetting(mConst.dmRegScaleUpToFit, False)) Then Continue For
            lShape.Height = lShape.Height * lWidth / lShape.Width
            lShape.Width = lWidth
        Next
    End Sub

    ''' <summary>
    ''' The active document's version in the Manage Version window (030's fManageVersions, whose
    ''' Path gives the document's file name); its OK keeps the version it shows, Cancel or closing
    ''' it keeps nothing.
    ''' </summary>
    Public Overridable Sub ManageVersion()
        Dim lDoc As Word.Document = mDOM.HostApp.ActiveDocument
        Dim lVersion As XElement = mWordLink.DocVersion(lDoc)
        Dim lForm As New fManageVersions(lVersion IsNot Nothing, lDoc.FullName, CBool(If(lVersion?.@AllPages, False)), If(lVersion?.Value, ""), CBool(If(lVersion?.@Visible, False))) With {.Cancelled = True}
        lForm.ShowDialog()
        If Not lForm.Cancelled Then mWordLink.SetDocVersion(lDoc, lForm.VersionText, lForm.IsVisibilityChecked, lForm.AllPages)
    End Sub

    ''' <summary>The user settings window on Word's window; its OK writes the settings the add-in reads.</summary>
    Public Overridable Sub EditSettings()
        Dim f As New fUserSettings(mDOM.WordHWnd())
        f.Show()
    End Sub

    ''' <summary>The online help's overview of linking in Word.</summary>
    Public Overridable Sub ShowHelp()
        OnlineAssistantConnector.LaunchOnlineHelp(mConst.dmWordOnlineHelpModule, mConst.dmWordOnlineHelpTopicOverview)
    End Sub

    Public Overridable Sub CleanUpDocProps(vDoc As Word.Document)
        mWordLink.CleanUpRecords(vDoc)
    End Sub

    ''' <summary>
    ''' Word's cut, copy and paste (mWordLink.CutCopy, BeforePaste, AfterPaste): the linked items
    ''' cut or copied are linked again where they are pasted.
    ''' </summary>
    Public Overridable Sub CutEvent()
        mWordLink.CutCopy(True)
    End Sub

    Public Overridable Sub CopyEvent()
        mWordLink.CutCopy(False)
    End Sub

    Public Overridable Sub BeforePasteEvent()
        mWordLink.BeforePaste()
    End Sub

    ''' <summary>Whether the paste goes into a linked table, whose text its next update writes over.</summary>
    Public Overridable Function PasteWillChangeTables() As Boolean
        For Each lTable As Word.Table In mDOM.HostApp.Selection.Tables
            If mWordLink.LoadLink(mDOM.HostApp.ActiveDocument, lTable) IsNot Nothing Then Return True
        Next
        Return False
    End Function

    Public Overridable Sub AfterPasteEvent()
        mWordLink.AfterPaste()
    End Sub

    Public Overridable Function LinkedItemsInDoc(Optional vDoc As Word.Document = Nothing, Optional vForPaste As Boolean = False, Optional vLoad As Boolean = False, Optional vOnlyTextTables As Boolean = False, Optional vPrompt As Boolean = False, Optional ByRef rCancel As Boolean = False) As iCollection
        If vDoc Is Nothing Then vDoc = SafeWordCalls.TryGetActiveDocument()
        If vDoc Is Nothing Then Return New iCollection
        Return mWordLink.LinkedItems(vDoc, vDoc.Tables)
    End Function

    Public Overridable Function ViewSourceCaption() As String
        Return mMenus.gcViewSourceCaption
    End Function

    Public Overridable Function UpdateCaption() As String
        Return mMenus.gcUpdateCaption
    End Function

    Public Overridable Function NoDMOpenEvent() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegNoDMOpenEvent, False))
    End Function

    Public Overridable Function NoDMSaveEvent() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegNoDMSaveEvent, False))
    End Function

    Public Overridable Function NoDMSaveAsEvent() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegNoDMSaveAsEvent, False))
    End Function

    Public Overridable Function NoDMPrintEvent() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegNoDMPrintEvent, False))
    End Function

    Public Overridable Function NoDMCutEvent() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegNoDMCutEvent, False))
    End Function

    Public Overridable Function NoDMCopyEvent() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegNoDMCopyEvent, False))
    End Function

    Public Overridable Function NoDMPasteEvent() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegNoDMPasteEvent, False))
    End Function

    Public Overridable Function OnDMOpen1() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMOpen1, ""))
    End Function

    Public Overridable Function OnDMOpen2() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMOpen2, ""))
    End Function

    Public Overridable Function OnDMOpen3() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMOpen3, ""))
    End Function

    Public Overridable Function OnDMOpen4() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMOpen4, ""))
    End Function

    Public Overridable Function OnDMSave1() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMSave1, ""))
    End Function

    Public Overridable Function OnDMSave2() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMSave2, ""))
    End Function

    Public Overridable Function OnDMSave3() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMSave3, ""))
    End Function

    Public Overridable Function OnDMSave4() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMSave4, ""))
    End Function

    Public Overridable Function OnDMSaveAs1() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMSaveAs1, ""))
    End Function

    Public Overridable Function OnDMSaveAs2() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMSaveAs2, ""))
    End Function

    Public Overridable Function OnDMSaveAs3() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMSaveAs3, ""))
    End Function

    Public Overridable Function OnDMSaveAs4() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMSaveAs4, ""))
    End Function

    Public Overridable Function OnDMPrint1() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMPrint1, ""))
    End Function

    Public Overridable Function OnDMPrint2() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMPrint2, ""))
    End Function

    Public Overridable Function OnDMPrint3() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMPrint3, ""))
    End Function

    Public Overridable Function OnDMPrint4() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMPrint4, ""))
    End Function

    Public Overridable Function OnDMCut1() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMCut1, ""))
    End Function

    Public Overridable Function OnDMCut2() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMCut2, ""))
    End Function

    Public Overridable Function OnDMCut3() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMCut3, ""))
    End Function

    Public Overridable Function OnDMCut4() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMCut4, ""))
    End Function

    Public Overridable Function OnDMCopy1() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMCopy1, ""))
    End Function

    Public Overridable Function OnDMCopy2() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMCopy2, ""))
    End Function

    Public Overridable Function OnDMCopy3() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMCopy3, ""))
    End Function

    Public Overridable Function OnDMCopy4() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMCopy4, ""))
    End Function

    Public Overridable Function OnDMPaste1() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMPaste1, ""))
    End Function

    Public Overridable Function OnDMPaste2() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMPaste2, ""))
    End Function

    Public Overridable Function OnDMPaste3() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMPaste3, ""))
    End Function

    Public Overridable Function OnDMPaste4() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegOnDMPaste4, ""))
    End Function

    Public Overridable Function SuppressOpen() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegSuppressOpen, False))
    End Function

    Public Overridable Function SuppressSave() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegSuppressSave, False))
    End Function

    Public Overridable Function SuppressSaveAs() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegSuppressSaveAs, False))
    End Function

    Public Overridable Function SuppressPrint() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegSuppressPrint, False))
    End Function

    Public Overridable Function SuppressCut() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegSuppressCut, False))
    End Function

    Public Overridable Function SuppressCopy() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegSuppressCopy, False))
    End Function

    Public Overridable Function SuppressPaste() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegSuppressPaste, False))
    End Function

    Public Overridable Sub RunMacros(vMacros As String)
        Throw New NotImplementedException("RunMacros: how the macros are listed in vMacros is in no file")
    End Sub

    ''' <summary>
    ''' The selected tables formatted by the user's table settings (mWordDLL.FormatTable) as their
    ''' type gives, or as large tables (AutoFormatLargeTable); False when no table is selected.
    ''' </summary>
    Public Overridable Function AutoFormatTable() As Boolean
        Return FormatSelectedTables(False)
    End Function

    Public Overridable Function AutoFormatLargeTable() As Boolean
        Return FormatSelectedTables(True)
    End Function

    Private Function FormatSelectedTables(ByVal vLarge As Boolean) As Boolean
        Dim lTables As Word.Tables = mDOM.HostApp.Selection.Tables
        For Each lTable As Word.Table In lTables
            mWordDLL.FormatTable(lTable, vLarge)
        Next
        Return lTables.Count > 0
    End Function

    ''' <summary>The selected tables' columns fitted to their text, the first one to its type's width where one is set.</summary>
    Public Overridable Sub AutoFitTableStep2()
        For Each lTable As Word.Table In mDOM.HostApp.Selection.Tables
            mWordDLL.AutoFitTable(lTable)
        Next
    End Sub

    Public Overridable Function BreakOutImportMenus() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegBreakOutImportMenus, False))
    End Function

    Public Overridable Function HideQuickXLImport() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHideQuickXLImport, False))
    End Function

    Public Overridable Function HidePPTImport() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHidePPTImport, False))
    End Function

    Public Overridable Function HideWordTables() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHideWordTables, False))
    End Function

    Public Overridable Function HideTabbedTables() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHideTabbedTables, False))
    End Function

    Public Overridable Function HideImportTableAsPicture() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHideImportTableAsPicture, False))
    End Function

    Public Overridable Function HideImportChartAsPicture() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHideImportChartAsPicture, False))
    End Function

    Public Overridable Function HideImportCellAsText() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHideImportCellAsText, False))
    End Function

    Public Overridable Function HideImportTableAsEmbXLS() As Boolean
        Return False
    End Function

    Public Overridable Function HideImportTableAsEmbXLC() As Boolean
        Return False
    End Function

    Public Overridable Function HideImportTableAsEmbMSGraph() As Boolean
        Return False
    End Function

    Public Overridable Function HideAutoFormatTable() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHideAutoFormatTable, False))
    End Function

    Public Overridable Function HideRotateShape() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHideRotateShape, False))
    End Function

    Public Overridable Function HideScaleShape() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHideScaleShape, False))
    End Function

    Public Overridable Function QuickXLImportCaption() As String
        Return mMenus.gcQuickXLImportCaption
    End Function

    Public Overridable Function BuildWordTableCaption() As String
        Return mMenus.gcBuildWordTableCaption
    End Function

    Public Overridable Function ImportTableAsPictureCaption() As String
        Return mMenus.gcImportTableAsPictureCaption
    End Function

    Public Overridable Function ImportTableAsWordTableCaption() As String
        Return mMenus.gcImportTableAsWordTableCaption
    End Function

    Public Overridable Function ImportTableAsTabbedTableCaption() As String
        Return mMenus.gcImportTableAsTabbedTableCaption
    End Function

    Public Overridable Function ImportChartAsPictureCaption() As String
        Return mMenus.gcImportChartAsPictureCaption
    End Function

    Public Overridable Function ImportCellAsTextCaption() As String
        Return mMenus.gcImportCellAsTextCaption
    End Function

    Public Overridable Function ImportByNameCaption() As String
        Return mMenus.gcImportByNameCaption
    End Function

    Public Overridable Function ScaleShapeToFitCaption() As String
        Return mMenus.gcToFitPageColumnWidthCaption
    End Function

    ''' <summary>The selected table's first column, its width or AutoFit (fResizeTableFirstCol).</summary>
    Public Overridable Sub ResizeTableFirstColumn()
        Dim lForm As New fResizeTableFirstCol(mDOM.WordHWnd())
        lForm.Show()
    End Sub

    Public Overridable Function FormatTableMac() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegFormatTableMac, False))
    End Function

    Public Overridable Function EmbWordTableSrcXMLFromDOT(vDocArray As Object) As String
        Throw New NotImplementedException("EmbWordTableSrcXMLFromDOT: what vDocArray holds is in no file, and nothing calls it")
    End Function

    ''' <summary>
    ''' The link record (XML) of the first linked table of vDoc, such as a document embedded in a
    ''' slide; "" when none is linked.
    ''' </summary>
    Public Overridable Function EmbWordTableSrcXML(vDoc As Word.Document) As String
        For Each lTable As Word.Table In vDoc.Tables
            Dim lXML As String = mWordLink.LinkXML(vDoc, lTable)
            If lXML <> "" Then Return lXML
        Next
        Return ""
    End Function

    Public Overridable Function RebuildEmbWordTable(vVar As Object) As Object
        Throw New NotImplementedException("RebuildEmbWordTable: what vVar holds and what the table is rebuilt from are in no file, and nothing calls it")
    End Function

    Public Overridable Function UpdateEmbWordTable(vVar As Object) As Object
        Throw New NotImplementedException("UpdateEmbWordTable: what vVar holds is in no file, and nothing calls it")
    End Function

    ''' <summary>
    ''' Whether linked items are to be highlighted, the user's setting (off while not set), and
    ''' whether the events that highlight them are on; the toggle draws or takes off the highlights.
    ''' </summary>
    Public Overridable Sub ToggleHighlightLinks()
        SetHighlightLinks(Not HighlightLinks())
        HighlightFileLinks()
    End Sub

    Public Overridable Function HighlightLinks() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHighlightLinks, False))
    End Function

    Public Overridable Function HighlightLinksEventsOn() As Boolean
        Return CBool(mPL.ReadSetting(mConst.dmRegHighlightLinksEventsOn, False))
    End Function

    Public Overridable Sub SetHighlightLinks(vVal As Boolean)
        mPL.WriteSetting(mConst.dmRegHighlightLinks, vVal)
    End Sub

    ''' <summary>
    ''' The linked items of vDoc (the active document when none is given), or vLinkedItems, shown
    ''' highlighted while link highlighting is on and as they were while it is off.
    ''' </summary>
    Public Overridable Sub HighlightFileLinks(Optional vDoc As Document = Nothing, Optional vLinkedItems As Object = Nothing)
        If vDoc Is Nothing Then vDoc = SafeWordCalls.TryGetActiveDocument()
        If vDoc Is Nothing Then Exit Sub
        For Each lItem As cLinkObject In If(vLinkedItems, LinkedItemsInDoc(vDoc))
            lItem.Highlight(vDoc, HighlightLinks())
        Next
    End Sub

    ''' <summary>
    ''' Each picture in vRange (the selection when none is given) grows (vUp) or shrinks by the
    ''' user's ScaleInterval, a percentage of its size, its height in proportion; none is scaled
    ''' while no interval is set.
    ''' </summary>
    Public Overridable Sub ScaleShape(Optional vRange As Range = Nothing, Optional vUp As Boolean = True)
        Dim lFactor As Single = 1 + CSng(mPL.ReadSetting(mConst.dmRegScaleInterval, 0)) / If(vUp, 100, -100)
        For Each lShape As Word.InlineShape In If(vRange Is Nothing, mDOM.HostApp.Selection.InlineShapes, vRange.InlineShapes)
            lShape.Height = lShape.Height * lFactor
            lShape.Width = lShape.Width * lFactor
        Next
    End Sub

    ''' <summary>The prefix of the hot keys' labels on keyboard buttons.</summary>
    Public Overridable Function dmHotKeyPrefix() As String
        Return mConst.dmHotKeyPrefix
    End Function

    ''' <summary>The keys the user set for scaling a picture up and down ("" while none is set).</summary>
    Public Overridable Function ScalePictureUpKey() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegScalePictureUpKey, ""))
    End Function

    Public Overridable Function ScalePictureDownKey() As String
        Return CStr(mPL.ReadSetting(mConst.dmRegScalePictureDownKey, ""))
    End Function

    Public Overridable Function WarnHaltTrackChanges() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Excel's sends: the arguments {selection direction, graph alert, timeout skip, destination
    ''' type, skip prompt}, or the name to use (export by name, as a picture).
    ''' </summary>
    Public Overridable Function QuickGrabFromXL(Optional vArgs As Object = Nothing) As Integer
        Dim lArgs As Object() = TryCast(vArgs, Object())
        If lArgs IsNot Nothing Then Return QuickGrab(True, vForceShapeType:=CInt(lArgs(3)))
        Return QuickGrab(True, If(TryCast(vArgs, String), ""))
    End Function

    ''' <summary>
    ''' The range selected in Excel embedded at the Word selection (the workbook Excel's add-in
    ''' saves of it) and linked, as an Excel sheet, an Excel chart or an MS Graph.
    ''' </summary>
    Public Overridable Function ImportXLRangeAsXLS(Optional vFromXL As Boolean = False, Optional vNameToUse As String = "") As Integer
        Return mWordLink.LinkSelectionEmbedded(vNameToUse, DMVBLibB.mConst.dmDestEmbXLS)
    End Function

    Public Overridable Function ImportXLRangeAsXLC(Optional vFromXL As Boolean = False, Optional vNameToUse As String = "", Optional vOKToReplaceSel As Boolean = False) As Integer
        Return mWordLink.LinkSelectionEmbedded(vNameToUse, DMVBLibB.mConst.dmDestEmbXLC)
    End Function

    Public Overridable Function ImportXLRangeAsMSGraph(Optional vFromXL As Boolean = False, Optional vNameToUse As String = "") As Integer
        Return mWordLink.LinkSelectionEmbedded(vNameToUse, DMVBLibB.mConst.dmDestMSGraph)
    End Function

    Public Overridable Function BuildWordTableCalledFromXL(Optional vArgs As Object = Nothing) As Integer
        Return BuildWordTable(True, vNameToUse:=If(vArgs Is Nothing, "", CStr(vArgs)))
    End Function

    Public Overridable Function BuildTabbedTableCalledFromXL(Optional vArgs As Object = Nothing) As Integer
        Return BuildTabbedTable(True, vNameToUse:=If(TryCast(vArgs, String), ""))
    End Function

    Public Overridable Function BuildWordTableCalledFromPPT(Optional vArgs As Object = Nothing)
        Throw New NotImplementedException("BuildWordTableCalledFromPPT: no file holds the Word linking engine")
    End Function

    Public Overridable Sub BuildWordTableCalledFromWord()
        BuildWordTable(False)
    End Sub

    Public Overridable Sub BuildTabbedTableCalledFromWord()
        BuildTabbedTable(False)
    End Sub

    Public Overridable Sub QuickSendPPTFromWord()
        Throw New NotImplementedException("QuickSendPPTFromWord: no file holds the Word linking engine")
    End Sub

    ''' <summary>The selected pictures scaled up or down by a step (ScaleShape), as the scaling hot keys do.</summary>
    Public Overridable Sub ScaleShapeUp()
        ScaleShape(vUp:=True)
    End Sub

    Public Overridable Sub ScaleShapeDown()
        ScaleShape(vUp:=False)
    End Sub

    Public Overridable Function QuickSendPPTFromPPT(Optional vArgs As Object = Nothing) As Integer
        Throw New NotImplementedException("QuickSendPPTFromPPT: no file holds the Word linking engine")
    End Function

    ''' <summary>
    ''' Colours the selection's fill, borders or text with vColor, which becomes the last colour
    ''' used of its kind; -1 takes the last colour used again (none while no colour was used).
    ''' </summary>
    Public Overridable Sub ApplyFillColor(Optional vColor As Integer = -1)
        If vColor = -1 Then vColor = mPL.LastFillColor() Else mPL.SetLastFillColor(vColor)
        If vColor <> DMVBLibB.mConst.dmColorUnchanged Then mDOM.HostApp.Selection.Shading.BackgroundPatternColor = vColor
    End Sub

    Public Overridable Sub ApplyBorderColor(Optional vColor As Integer = -1)
        If vColor = -1 Then vColor = mPL.LastBorderColor() Else mPL.SetLastBorderColor(vColor)
        If vColor <> DMVBLibB.mConst.dmColorUnchanged Then mDOM.HostApp.Selection.Borders.OutsideColor = vColor
    End Sub

    Public Overridable Sub ApplyTextColor(Optional vColor As Integer = -1)
        If vColor = -1 Then vColor = mPL.LastTextColor() Else mPL.SetLastTextColor(vColor)
        If vColor <> DMVBLibB.mConst.dmColorUnchanged Then mDOM.HostApp.Selection.Font.Color = vColor
    End Sub

    ''' <summary>
    ''' Fills a colour menu with a button per standard colour (caption its name, tag its colour,
    ''' parameter the menu it is for), cleared first where asked.
    ''' </summary>
    Public Overridable Sub PopulateDMColorMenu(Optional vWhichMenu As Integer = 0, Optional vPopup As Microsoft.Office.Core.CommandBarPopup = Nothing, Optional vClearExisting As Boolean = False)
        If vPopup Is Nothing Then Exit Sub
        Dim lPopup As Object = vPopup
        If vClearExisting Then
            For i As Integer = lPopup.Controls.Count To 1 Step -1
                lPopup.Controls(i).Delete()
            Next
        End If
        Const msoControlButton As Integer = 1
        Dim lColors = iXML.ReadStdColorsFromXML(IO.Path.Combine(New iFileLocations().PresLinkLocalRootPath, mConst.dmFileStandardColorsXML))
        If lColors Is Nothing Then Exit Sub
        For Each lColor In lColors
            Dim lButton As Object = lPopup.Controls.Add(msoControlButton)
            lButton.Caption = lColor(0)
            lButton.Tag = lColor(1)
            lButton.Parameter = CStr(vWhichMenu)
        Next
    End Sub

End Class
