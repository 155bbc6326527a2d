' The Excel side of presentation linking (the commands Dispatcher.ChartsAndLandmarks,
' .OpenSources and .SendsAndColors override): each command opens a DM state and hands on to
' PresLink's global object (TalnoNia's iGlobal), as the PresLinkXL region of DispatcherBase.vb does;
' the chart tool's pastes go to its ChartTool.

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports DMVBLibB

Partial Public Class DispatcherBase

    ' --- overridden in Dispatcher.ChartsAndLandmarks.vb ---
    Public Overridable Sub ResizeChartToPPTPL()
        ' ResizeChartToWordPL makes this same PresLinkDispatcher call, so overriding this method
        ' does not change that command.
        Dim st As New iDMState
        PresLinkDispatcher.ResizeChartToPPTPL()
        st.Dispose()
    End Sub

    Public Overridable Sub InsertStdChart()
        Dim st As New iDMState
        ' InsertStdChart takes no argument; which standard chart is inserted, and where, is
        ' decided by PresLink.
        PresLinkDispatcher.InsertStdChart()
        st.Dispose()
    End Sub

    ' Linked: the value axis runs from 0 (or the lowest value) to the top of the data; the TopNFOnly
    ' forms set only its top, with a plain or a percent number format.
    Public Overridable Sub AdjustYAxisLinked(Optional vForPPTEmbXLC As Boolean = False)
        Dim st As New iDMState
        ' The Linked form passes False and an empty format string. The two TopNFOnly forms pass
        ' True with a format, so only they supply a number format.
        PresLinkDispatcher.AdjustYAxis(False, "")
        st.Dispose()
    End Sub

    Public Overridable Sub AdjustYAxisTopNFOnlyStd(Optional vForPPTEmbXLC As Boolean = False)
        Dim st As New iDMState
        ' "#,##0" is Excel's thousands-separated whole-number format, so a top of 12345.6 shows as
        ' 12,346.
        PresLinkDispatcher.AdjustYAxis(True, "#,##0")
        st.Dispose()
    End Sub

    Public Overridable Sub AdjustYAxisTopNFOnlyPercent(Optional vForPPTEmbXLC As Boolean = False)
        Dim st As New iDMState
        ' "0%" shows a value times 100 with a percent sign, so a top of 0.25 shows as 25%. This
        ' form suits axes whose values are fractions.
        PresLinkDispatcher.AdjustYAxis(True, "0%")
        st.Dispose()
    End Sub

    Public Overridable Sub CopyChartInfo()
        ' The chart tool commands call ChartTool's members on the type itself, with no
        ' PresLinkDispatcher and no iDMState in between.
        TalnoNia.ChartTool.ChartTool.CopyChartInfo()
    End Sub

    Public Overridable Sub PasteAllFormattingForCharts()
        TalnoNia.ChartTool.ChartTool.PasteAllFormattingForCharts()
    End Sub

    Public Overridable Sub PasteChartSizingForCharts()
        TalnoNia.ChartTool.ChartTool.PasteChartSizingForCharts()
    End Sub

    Public Overridable Sub PasteBordersForCharts()
        TalnoNia.ChartTool.ChartTool.PasteBordersForCharts()
    End Sub

    Public Overridable Sub PasteAxesAndGridlinesForCharts()
        ' The ChartTool names differ slightly: this command calls PasteAxesGridlinesForCharts, and
        ' PasteFontsAndTextSizeForCharts calls PasteFontsTextSizeForCharts.
        TalnoNia.ChartTool.ChartTool.PasteAxesGridlinesForCharts()
    End Sub

    Public Overridable Sub PasteFontsAndTextSizeForCharts()
        TalnoNia.ChartTool.ChartTool.PasteFontsTextSizeForCharts()
    End Sub

    Public Overridable Sub PasteAreaFillsForCharts()
        TalnoNia.ChartTool.ChartTool.PasteAreaFillsForCharts()
    End Sub

    Public Overridable Sub ApplySourceChartFormattingForCharts()
        TalnoNia.ChartTool.ChartTool.ApplySourceChartFormattingForCharts()
    End Sub

    Public Overridable Function ResizeChartToPPTPLOnEmbXLC() As Integer
        Dim st As New iDMState
        ' As in the other functions here, the result is assigned to the function name, so
        ' st.Dispose runs after the PresLink call has produced it.
        ResizeChartToPPTPLOnEmbXLC = PresLinkDispatcher.ResizeChartToPPTPLOnEmbXLC()
        st.Dispose()
    End Function

    Public Overridable Function SheetPrintAreaSrcLMsVar() As Object
        Dim st As New iDMState
        ' The sheet and book forms differ only in the PresLink member they call, and both return
        ' PresLink's Object unchanged.
        SheetPrintAreaSrcLMsVar = PresLinkDispatcher.SheetPrintAreaSrcLMsVar()
        st.Dispose()
    End Function

    Public Overridable Function BookPrintAreaSrcLMsVar() As Object
        Dim st As New iDMState
        BookPrintAreaSrcLMsVar = PresLinkDispatcher.BookPrintAreaSrcLMsVar()
        st.Dispose()
    End Function

    Public Overridable Sub NukeDupedChart(ByRef rChartDupe As Object)
        Dim st As New iDMState
        ' rChartDupe is ByRef here, so a caller sees a new value only if
        ' PresLinkDispatcher.NukeDupedChart takes it ByRef too.
        PresLinkDispatcher.NukeDupedChart(rChartDupe)
        st.Dispose()
    End Sub

    Public Overridable Function QuickGrabSrcLMVar(Optional vNameToUse As String = "", Optional vCurDestSrcLMVar As Object = Nothing) As Object
        Dim st As New iDMState
        ' When the caller gives neither, an empty name and Nothing for the current destination are
        ' passed on as they are.
        QuickGrabSrcLMVar = PresLinkDispatcher.QuickGrabSrcLMVar(vNameToUse, vCurDestSrcLMVar)
        st.Dispose()
    End Function

    Public Overridable Function BuildTableSrcLMVar(ByVal vSkipBlankRows As Integer, ByVal vSkipBlankCols As Integer, Optional vNameToUse As String = "", Optional vHonorColorExceptions As Boolean = False) As Object
        Dim st As New iDMState
        BuildTableSrcLMVar = PresLinkDispatcher.BuildTableSrcLMVar(vSkipBlankRows, vSkipBlankCols, vNameToUse)
        st.Dispose()
    End Function

    Public Overridable Sub ClearRedoStack()
        ' ClearRedoStack goes straight to the undo object returned by iUndoRedo(False), with no
        ' iDMState, like DMUndo and DMRedo.
        oDMXLLib.iUndoRedo(False).ClearRedoStack()
    End Sub

    Public Overridable Function CopyAndBuildPowerPointTableSrcLMVar(ByVal vWorkbookName As String, ByVal vRangeAddress As String, ByVal vPath As String) As Object
        Dim st As New iDMState
        ' The workbook name, range address and path are passed in that order, and the built table
        ' comes back from PresLink as an Object.
        CopyAndBuildPowerPointTableSrcLMVar = PresLinkDispatcher.CopyAndBuildPowerPointTableSrcLMVar(vWorkbookName, vRangeAddress, vPath)
        st.Dispose()
    End Function

    Public Overridable Function BuildTabbedTableSrcLMVar(vSkipBlankRows As Integer, vSkipBlankCols As Integer, Optional vNameToUse As String = "") As Object
        Dim st As New iDMState
        ' This is the same PresLink member as BuildTableSrcLMVar, with True added as a fourth
        ' argument; that flag is what makes the build tabbed.
        BuildTabbedTableSrcLMVar = PresLinkDispatcher.BuildTableSrcLMVar(vSkipBlankRows, vSkipBlankCols, vNameToUse, True)
        st.Dispose()
    End Function

    Public Overridable Function PromptToImportTabbedTableCalledFromXL(ByVal vHeaderRows As Integer, ByVal vMaxHeaderRows As Integer, ByVal vColSpacing As Integer, ByVal vFirstColWidthPercentage As Integer, ByVal vExistingTabStopsOffPage As Boolean) As Object
        Dim st As New iDMState
        ' The header row counts, column spacing, first-column width percentage and off-page flag
        ' go to PresLink unchanged, and the prompt's result is returned as is.
        PromptToImportTabbedTableCalledFromXL = PresLinkDispatcher.PromptToImportTabbedTableCalledFromXL(vHeaderRows, vMaxHeaderRows, vColSpacing, vFirstColWidthPercentage, vExistingTabStopsOffPage)
        st.Dispose()
    End Function

    Public Overridable Sub BasicFileClose(ByVal vFileName As String)
        Dim st As New iDMState
        ' BasicFileClose calls the same PresLink member as CloseOpenWkb, so both close a workbook
        ' by name in the same way.
        PresLinkDispatcher.CloseOpenWkb(vFileName)
        st.Dispose()
    End Sub

    Public Overridable Function LoadLMsToSrcFileVar(ByVal vSrcFileVar As Object, ByVal vSrcLMsVar As Object) As Object
        Dim st As New iDMState
        ' The source file variant and the landmark variant go in, and PresLink's combined result
        ' comes back as an Object.
        LoadLMsToSrcFileVar = PresLinkDispatcher.LoadLMsToSrcFileVar(vSrcFileVar, vSrcLMsVar)
        st.Dispose()
    End Function

    Public Overridable Function RefreshFileVarA(ByVal vFilesVar As Object, ByVal vLoadLMs As Boolean, Optional vSrcLMsVar As Object = Nothing) As Object
        Dim st As New iDMState
        ' vSrcLMsVar defaults to Nothing and is passed on whether vLoadLMs is True or False.
        RefreshFileVarA = PresLinkDispatcher.RefreshFileVarA(vFilesVar, vLoadLMs, vSrcLMsVar)
        st.Dispose()
    End Function

    Public Overridable Sub MakePlaceholderOutline(ByVal vWidth As Integer, ByVal vHeight As Integer, ByVal vColor As Integer)
        Dim st As New iDMState
        ' Width, height and colour are Integers passed straight to PresLink; the units and colour
        ' encoding are PresLink's.
        PresLinkDispatcher.MakePlaceholderOutline(vWidth, vHeight, vColor)
        st.Dispose()
    End Sub

    Public Overridable Sub MakeTableOutline()
        Dim st As New iDMState
        PresLinkDispatcher.MakeTableOutline()
        st.Dispose()
    End Sub

    Public Overridable Function LocateSourceGroupA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vSheetLevelAddr As String, ByVal vReadOnly As Boolean, ByVal vActivate As Boolean, ByVal vTagIfUntagged As Boolean, Optional vMRUNames As Object = Nothing, Optional vActivateBestGuess As Boolean = False) As Object
        Dim st As New iDMState
        ' Group and chart lookups share one PresLink member, LocateSourceShapeA, and name the kind
        ' of shape in its first argument: dmSrcFileTypeXLGroups here and dmSrcFileTypeXLCharts for
        ' charts.
        LocateSourceGroupA = PresLinkDispatcher.LocateSourceShapeA(iVBLibConst2.dmSrcFileTypeXLGroups, vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vReadOnly, vActivate, vTagIfUntagged)
        st.Dispose()
    End Function

    Public Overridable Function LocateSourceChartA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vSheetLevelAddr As String, ByVal vReadOnly As Boolean, ByVal vActivate As Boolean, ByVal vTagIfUntagged As Boolean, Optional vMRUNames As Object = Nothing, Optional vTryBestGuessIfLandmarkNA As Boolean = False, Optional vActivateBestGuess As Boolean = False) As Object
        Dim st As New iDMState
        LocateSourceChartA = PresLinkDispatcher.LocateSourceShapeA(iVBLibConst2.dmSrcFileTypeXLCharts, vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vReadOnly, vActivate, vTagIfUntagged)
        st.Dispose()
    End Function

    Public Overridable Function LocateSourceChart(ByVal vFileName As String, ByVal vPath As String, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vSheetLevelAddr As String, ByVal vReadOnly As Boolean, ByVal vActivate As Boolean, ByVal vTagIfUntagged As Boolean) As Object
        Dim st As New iDMState
        ' This form has no file ID parameter and passes "" in its place. For example,
        ' LocateSourceChart(name, path, ...) becomes LocateSourceShapeA(dmSrcFileTypeXLCharts,
        ' name, path, "", ...).
        LocateSourceChart = PresLinkDispatcher.LocateSourceShapeA(iVBLibConst2.dmSrcFileTypeXLCharts, vFileName, vPath, "", vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vReadOnly, vActivate, vTagIfUntagged)
        st.Dispose()
    End Function

    Public Overridable Function LocateSourceRangeA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vAddrActual As String, ByVal vAddrAdjusted As String, ByVal vReadOnly As Boolean, ByVal vActivate As Integer, ByVal vTagIfUntagged As Boolean, Optional vMRUNames As Object = Nothing, Optional vTryBestGuessIfLandmarkNA As Boolean = False, Optional vActivateBestGuess As Boolean = False) As Object
        Dim st As New iDMState
        ' Ranges use their own PresLink member, which takes two addresses, the actual one and the
        ' adjusted one. Here vActivate is an Integer, where the chart and group forms use a
        ' Boolean.
        LocateSourceRangeA = PresLinkDispatcher.LocateSourceRangeA(vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vAddrActual, vAddrAdjusted, vReadOnly, vActivate, vTagIfUntagged)
        st.Dispose()
    End Function

    ' --- overridden in Dispatcher.OpenSources.vb ---
    Public Overridable Function LocateSourceRange(ByVal vFileName As String, ByVal vPath As String, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vAddrActual As String, ByVal vAddrAdjusted As String, ByVal vReadOnly As Boolean, ByVal vActivate As Integer, ByVal vTagIfUntagged As Boolean) As Object
        Dim st As New iDMState
        ' Like LocateSourceChart, this form without a file ID passes "" where LocateSourceRangeA
        ' takes vFileID.
        LocateSourceRange = PresLinkDispatcher.LocateSourceRangeA(vFileName, vPath, "", vDMWksName, vLandmark, vLMFriendly, vAddrActual, vAddrAdjusted, vReadOnly, vActivate, vTagIfUntagged)
        st.Dispose()
    End Function

    Public Overridable Function LocateSourceFileA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, Optional ByVal vReadOnly As Boolean = False, Optional ByVal vMRUNames As Object = Nothing) As Object
        Dim st As New iDMState
        ' vReadOnly defaults to False, so a source is opened for editing unless the caller asks
        ' otherwise.
        LocateSourceFileA = PresLinkDispatcher.LocateSourceFileA(vFileName, vPath, vFileID, vReadOnly)
        st.Dispose()
    End Function

    Public Overridable Function LocateSourceFile(ByVal vFileName As String, ByVal vPath As String) As Object
        Dim st As New iDMState
        ' Here too "" stands in the file ID position.
        LocateSourceFile = PresLinkDispatcher.LocateSourceFileA(vFileName, vPath, "")
        st.Dispose()
    End Function

    Public Overridable Sub CloseSource2(ByVal vFileName As String, ByVal vBlankName As String, ByVal vXLCalc As Integer, ByVal vXLAlerts As Boolean, ByVal vXLSaveCalc As Boolean, ByVal vChangedCalcs As Boolean, ByVal vJustResetCalcs As Boolean, Optional ByVal vMRUNames As Object = Nothing)
        Dim st As New iDMState
        ' CloseSource2 and CloseSource forward the same seven arguments, in the same order, to
        ' PresLinkDispatcher.CloseSource.
        PresLinkDispatcher.CloseSource(vFileName, vBlankName, vXLCalc, vXLAlerts, vXLSaveCalc, vChangedCalcs, vJustResetCalcs)
        st.Dispose()
    End Sub

    Public Overridable Sub CloseSource(ByVal vFileName As String, ByVal vBlankName As String, ByVal vXLCalc As Integer, ByVal vXLAlerts As Boolean, ByVal vXLSaveCalc As Boolean, ByVal vChangedCalcs As Boolean, ByVal vJustResetCalcs As Boolean)
        Dim st As New iDMState
        PresLinkDispatcher.CloseSource(vFileName, vBlankName, vXLCalc, vXLAlerts, vXLSaveCalc, vChangedCalcs, vJustResetCalcs)
        st.Dispose()
    End Sub

    Public Overridable Function GetCellText(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Object
        Dim st As New iDMState
        ' The cell is identified by workbook name, sheet-level address, path and file ID, and
        ' PresLink's text result is returned as an Object.
        GetCellText = PresLinkDispatcher.GetCellText(vWkbName, vSheetLevelAddr, vPath, vFileID)
        st.Dispose()
    End Function

    Public Overridable Function OpenWordTableSrcLMVar(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vSkipBlankRows As Boolean, ByVal vSkipBlankCols As Boolean, Optional ByVal vNameToUse As String = "") As Object
        Dim st As New iDMState
        ' The Word and tabbed table opens share OpenTableSrcLMVar. The last argument is False here
        ' and True in OpenTabbedTableSrcLMVar.
        OpenWordTableSrcLMVar = PresLinkDispatcher.OpenTableSrcLMVar(vWkbName, vSheetLevelAddr, vPath, vFileID, vSkipBlankRows, vSkipBlankCols, vNameToUse, False)
        st.Dispose()
    End Function

    Public Overridable Function OpenTabbedTableSrcLMVar(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vSkipBlankRows As Boolean, ByVal vSkipBlankCols As Boolean, Optional ByVal vNameToUse As String = "") As Object
        Dim st As New iDMState
        OpenTabbedTableSrcLMVar = PresLinkDispatcher.OpenTableSrcLMVar(vWkbName, vSheetLevelAddr, vPath, vFileID, vSkipBlankRows, vSkipBlankCols, vNameToUse, True)
        st.Dispose()
    End Function

    Public Overridable Function OpenRangeTableVar(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vSkipBlankRows As Boolean, ByVal vSkipBlankCols As Boolean) As Object
        Dim st As New iDMState
        ' This opens a range as a table variant through its own PresLink member, with the same
        ' blank row and column flags as the table opens.
        OpenRangeTableVar = PresLinkDispatcher.OpenRangeTableVar(vWkbName, vSheetLevelAddr, vPath, vFileID, vSkipBlankRows, vSkipBlankCols)
        st.Dispose()
    End Function

    Public Overridable Function CopyOpenRangePicture2(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vBlackFonts As Integer, ByVal vRemoveOSBorder As Boolean, Optional ByVal vForPPT As Boolean = False, Optional ByVal vHeightWidthRatio As Double = 0) As Integer
        Dim st As New iDMState
        ' The Integer that PresLink returns is this function's result code.
        CopyOpenRangePicture2 = PresLinkDispatcher.CopyOpenRangePicture2(vWkbName, vSheetLevelAddr, vPath, vFileID)
        st.Dispose()
    End Function

    Public Overridable Function CopyOpenChartPicture(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByRef rCopyResult As Integer, Optional ByVal vRemoveOSBorder As Boolean = False, Optional ByVal vForPPT As Boolean = False, Optional ByRef rChartDupe As Object = Nothing, Optional ByRef rOrigChart As Object = Nothing) As Object
        Dim st As New iDMState
        ' rOrigChart receives the shape PresLink returns, and the same object is the function
        ' result. rCopyResult is handed over ByRef for PresLink to set.
        rOrigChart = PresLinkDispatcher.CopyOpenShapePicture(vWkbName, vSheetLevelAddr, vPath, vFileID, rCopyResult)
        CopyOpenChartPicture = rOrigChart
        st.Dispose()
    End Function

    Public Overridable Function CopyOpenGroupPicture(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByRef rCopyResult As Integer, Optional ByVal vRemoveOSBorder As Boolean = False, Optional ByRef rOrigGroup As Object = Nothing) As Boolean
        Dim st As New iDMState
        rOrigGroup = PresLinkDispatcher.CopyOpenShapePicture(vWkbName, vSheetLevelAddr, vPath, vFileID, rCopyResult)
        ' The result is True only when PresLink leaves rCopyResult equal to dmLocateOK; any other
        ' code gives False, while rOrigGroup still holds whatever object came back.
        CopyOpenGroupPicture = (rCopyResult = iVBLibConst2.dmLocateOK)
        st.Dispose()
    End Function

    Public Overridable Function CopyOpenRangeEmbXLS(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vBlackFonts As Integer, ByVal vRemoveOSBorder As Boolean, ByVal vTempXLSFullName As String, Optional ByVal vResetScreenupdating As Boolean = True) As Integer
        Dim st As New iDMState
        ' vTempXLSFullName goes as the fifth argument, right after the file ID.
        CopyOpenRangeEmbXLS = PresLinkDispatcher.CopyOpenRangeEmbXLS(vWkbName, vSheetLevelAddr, vPath, vFileID, vTempXLSFullName)
        st.Dispose()
    End Function

    Public Overridable Function CopyOpenRangeEmbXLC(ByVal vFromWkbName As String, ByVal vFromSheetLevelAddr As String, ByVal vToEmbChartWkbName As String, ByVal vPath As String, ByVal vFileID As String) As Integer
        Dim st As New iDMState
        ' A local string stands where CopyOpenRangeXL2007Chart passes its caller's rDataRangeAddr,
        ' so this form gives no data range address back.
        Dim vDataRangeAddr As String = ""
        ' PresLink takes the arguments in a different order from this function: the destination
        ' chart workbook comes after the path and file ID.
        CopyOpenRangeEmbXLC = PresLinkDispatcher.CopyOpenRangeToChartWkb(vFromWkbName, vFromSheetLevelAddr, vPath, vFileID, vToEmbChartWkbName, vDataRangeAddr)
        st.Dispose()
    End Function

    Public Overridable Function CopyOpenRangeMSGraph(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Object
        Dim st As New iDMState
        CopyOpenRangeMSGraph = PresLinkDispatcher.CopyOpenRangeMSGraph(vWkbName, vSheetLevelAddr, vPath, vFileID)
        st.Dispose()
    End Function

    Public Overridable Function CopyOpenRangeMSGraph2(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Object
        Dim st As New iDMState
        ' This makes the same PresLink call as CopyOpenRangeMSGraph with the same four arguments.
        CopyOpenRangeMSGraph2 = PresLinkDispatcher.CopyOpenRangeMSGraph(vWkbName, vSheetLevelAddr, vPath, vFileID)
        st.Dispose()
    End Function

    Public Overridable Function CopyOpenRangeXL2007Chart(ByVal vFromWkbName As String, ByVal vFromSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String, ByVal vToEmbChartWkbName As String, ByRef rDataRangeAddr As String) As Integer
        Dim st As New iDMState
        ' rDataRangeAddr is ByRef here and is handed straight on, so the caller gets the address
        ' only if PresLink's parameter is ByRef too.
        CopyOpenRangeXL2007Chart = PresLinkDispatcher.CopyOpenRangeToChartWkb(vFromWkbName, vFromSheetLevelAddr, vPath, vFileID, vToEmbChartWkbName, rDataRangeAddr)
        st.Dispose()
    End Function

    Public Overridable Sub CloseOpenWkb(ByVal vWkbName As String)
        Dim st As New iDMState
        PresLinkDispatcher.CloseOpenWkb(vWkbName)
        st.Dispose()
    End Sub

    Public Overridable Function ActivateOpenRange(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Boolean
        Dim st As New iDMState
        ' The last argument tells PresLink what to activate: True for a range here, False for a
        ' chart in ActivateOpenChart.
        ActivateOpenRange = PresLinkDispatcher.ActivateOpenItem(vWkbName, vSheetLevelAddr, vPath, vFileID, True)
        st.Dispose()
    End Function

    Public Overridable Function ActivateOpenChart(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Boolean
        Dim st As New iDMState
        ActivateOpenChart = PresLinkDispatcher.ActivateOpenItem(vWkbName, vSheetLevelAddr, vPath, vFileID, False)
        st.Dispose()
    End Function

    Public Overridable Function TotalNames() As Integer
        Dim st As New iDMState
        TotalNames = PresLinkDispatcher.TotalNames()
        st.Dispose()
    End Function

    Public Overridable Function SelectionAddrs(ByVal vSrcFileNames As Object) As Object
        Dim st As New iDMState
        ' vSrcFileNames is an Object passed as it is, and the addresses come back as an Object.
        SelectionAddrs = PresLinkDispatcher.SelectionAddrs(vSrcFileNames)
        st.Dispose()
    End Function

    Public Overridable Function ChartSeriesTextVars(ByVal vWkbName As String, ByVal vChartName As String, ByVal vSeriesNum As Integer) As Object
        Dim st As New iDMState
        ' vSeriesNum picks a series of the named chart in the named workbook; its numbering is
        ' PresLink's.
        ChartSeriesTextVars = PresLinkDispatcher.ChartSeriesTextVars(vWkbName, vChartName, vSeriesNum)
        st.Dispose()
    End Function

    Public Overridable Sub ApplyTableFormattingRules()
        Dim st As New iDMState
        PresLinkDispatcher.ApplyTableFormattingRules()
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyStandardColorPalette()
        Dim st As New iDMState
        PresLinkDispatcher.ApplyStandardColorPalette()
        st.Dispose()
    End Sub

    ' --- overridden in Dispatcher.SendsAndColors.vb ---
    Public Overridable Sub ApplyStandardFont()
        Dim st As New iDMState
        PresLinkDispatcher.ApplyStandardFont()
        st.Dispose()
    End Sub

    Public Overridable Sub ConsolidateRowHeaders()
        Dim st As New iDMState
        PresLinkDispatcher.ConsolidateRowHeaders()
        st.Dispose()
    End Sub

    Public Overridable Sub SendTableToWordAsPicture()
        Dim st As New iDMState
        PresLinkDispatcher.SendTableToWordAsPicture()
        st.Dispose()
    End Sub

    Public Overridable Sub SendCellToWordAsText()
        Dim st As New iDMState
        PresLinkDispatcher.SendCellToWordAsText()
        st.Dispose()
    End Sub

    Public Overridable Function TestImportChartAsPicture() As Object
        ' The four TestImport functions return PresLink's result directly, with no iDMState.
        Return PresLinkDispatcher.TestImportChartAsPicture()
    End Function

    Public Overridable Function TestImportTableAsPicture() As Object
        Return PresLinkDispatcher.TestImportTableAsPicture()
    End Function

    Public Overridable Function TestImportCellAsText() As Object
        Return PresLinkDispatcher.TestImportCellAsText()
    End Function

    Public Overridable Function TestImportGroupAsPicture() As Object
        Return PresLinkDispatcher.TestImportGroupAsPicture()
    End Function

    Public Overridable Sub SendXLRangeToWordAsXLS()
        Dim st As New iDMState
        PresLinkDispatcher.SendXLRangeToWordAsXLS()
        st.Dispose()
    End Sub

    Public Overridable Sub SendXLRangeToWordAsXLC()
        Dim st As New iDMState
        PresLinkDispatcher.SendXLRangeToWordAsXLC()
        st.Dispose()
    End Sub

    Public Overridable Sub SendXLRangeToWordAsMSGraph()
        Dim st As New iDMState
        PresLinkDispatcher.SendXLRangeToWordAsMSGraph()
        st.Dispose()
    End Sub

    Public Overridable Sub SendChartToPPTAsPicture()
        Dim st As New iDMState
        PresLinkDispatcher.SendChartToPPTAsPicture()
        st.Dispose()
    End Sub

    Public Overridable Sub SendXLRangeToPPTAsPicture()
        ' The PowerPoint sends from here down to SmartFitToPPT run without an iDMState, while the
        ' Word sends above and SendChartToPPTAsPicture use one.
        PresLinkDispatcher.SendXLRangeToPPTAsPicture()
    End Sub

    Public Overridable Sub SendCellToPPTAsText()
        PresLinkDispatcher.SendCellToPPTAsText()
    End Sub

    Public Overridable Sub SendXLRangeToPPTAsXLS()
        PresLinkDispatcher.SendXLRangeToPPTAsXLS()
    End Sub

    Public Overridable Sub SendXLRangeToPPTAsXLC()
        PresLinkDispatcher.SendXLRangeToPPTAsXLC()
    End Sub

    Public Overridable Sub SendXLRangeToPPTAsMSGraph()
        PresLinkDispatcher.SendXLRangeToPPTAsMSGraph()
    End Sub

    Public Overridable Sub SmartFitToPPT()
        PresLinkDispatcher.SmartFitToPPT()
    End Sub

    Public Overridable Sub ReHideSrcFile(ByVal vFileName As String)
        Dim st As New iDMState
        ' vFileName names the source workbook to hide again, and PresLink decides how.
        PresLinkDispatcher.ReHideSrcFile(vFileName)
        st.Dispose()
    End Sub

    Public Overridable Sub RetakeXLCGalleryPics()
        Dim st As New iDMState
        PresLinkDispatcher.RetakeXLCGalleryPics()
        st.Dispose()
    End Sub

    Public Overridable Function ChartSourceSheetName(ByVal vOpenWkbName As String, ByVal vChartSheetName As String) As String
        Dim st As New iDMState
        ' Both names are passed as given, and PresLink's sheet name is returned as a String.
        ChartSourceSheetName = PresLinkDispatcher.ChartSourceSheetName(vOpenWkbName, vChartSheetName)
        st.Dispose()
    End Function

    Public Overridable Sub ApplyBorderColor(Optional ByVal vColor As Integer = -1)
        Dim st As New iDMState
        ' Called with no colour, -1 is passed on and PresLink decides what it selects.
        ' ApplyFillColor and ApplyTextColor use the same default.
        PresLinkDispatcher.ApplyBorderColor(vColor)
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyFillColor(Optional ByVal vColor As Integer = -1)
        Dim st As New iDMState
        PresLinkDispatcher.ApplyFillColor(vColor)
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyTextColor(Optional ByVal vColor As Integer = -1)
        Dim st As New iDMState
        PresLinkDispatcher.ApplyTextColor(vColor)
        st.Dispose()
    End Sub

    Public Overridable Sub PopulateDMColorMenu(Optional ByVal vWhichMenu As Integer = 0, Optional ByVal vPopup As CommandBarPopup = Nothing, Optional ByVal vClearExisting As Boolean = False)
        Dim st As New iDMState
        ' With no arguments, menu number 0, no popup and False for clearing are passed. A
        ' CommandBarPopup that is given is handed to PresLink to fill.
        PresLinkDispatcher.PopulateDMColorMenu(vWhichMenu, vPopup, vClearExisting)
        st.Dispose()
    End Sub

End Class
