' Routes calls on Dispatcher to the implementations it inherits from DispatcherBase. Most
' overridden members wrap the base call in a lambda and hand it to
' MainThreadExecutor.SyncExecuteOnNewStaThread. They catch any exception from that call and log
' it, so the caller gets either the base result or the type's default value, never an exception.
' DisplayHotKeyPrint works with the write-only DmEventsOn property to switch the library event
' flag off for the length of its call. The private Forward-prefixed methods at the end call the
' base versions directly on the current thread, with no executor and no exception handling.
Imports System.Drawing
Imports System.Windows.Forms
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.LinqExtensions
Imports DMUtilitiesBase
Imports DMVBLibB
Imports DMVBLib_NET
Imports DMVBLib_NET.Utilities.Common.Extensions
Imports DMVBLib_NET.Utilities.Persistence.CustomInfo
Imports DMVBLib_NET.Utilities.Persistence.WorksheetManagement
Imports DMVBLib_NET.Utilities.Verification
Imports DMXLLibB_NET
Imports BelreVo.Interop.CoiDirector.MSForms
Imports BelreVo.Utilities.Office.Excel.Extensions
Imports BelreVo.Utilities.Office.Excel.Globals
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports mDOM = DMVBLibB.Dispatcher

Partial Public Class Dispatcher
    Inherits DispatcherBase

#Region "DMVBLib direct pass-throughs"

#Region "In DispatcherView.vb pass-throughs"
#End Region

#Region "In BaseDispatcher.vb pass-throughs (yikes!)"


    ''' <summary>
    ''' Runs the base ConvertCAGR through the executor. Inside the lambda, MyBase binds to the
    ''' DispatcherBase implementation non-virtually, so the call cannot come back into this
    ''' override. Writing Me.ConvertCAGR here would recurse without end.
    ''' </summary>
    Public Overrides Sub ConvertCAGR()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ConvertCAGR()
                                                         End Sub)
        Catch ex As Exception
            ' Only the exception message is logged here, not the exception object. The stack trace
            ' is therefore lost, unlike the Logger.LogError(ex) calls used further down in this
            ' class.
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same wrapper shape as ConvertCAGR: the base ReplicateModule runs inside the executor, and
    ''' any exception is logged by message and swallowed.
    ''' </summary>
    Public Overrides Sub ReplicateModule()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ReplicateModule()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the base availability check through the executor and returns its Boolean. It also hands
    ''' back whatever error message the base check writes into rErrorMessage.
    ''' </summary>
    Public Overrides Function CheckIfCellsAreAvailable(vNumberOfCellsToCheck As Short, vVertical As Boolean, ByRef rErrorMessage As Object) As Boolean
        Try
            ' Visual Basic does not let a lambda capture a ByRef parameter. The value is therefore
            ' copied into a local, the lambda passes that local ByRef to the base method, and the
            ' result is copied back afterwards.
            Dim errorMessage As Object = rErrorMessage
            Dim result As Boolean = MainThreadExecutor.SyncExecuteOnNewStaThread(Function()
                                                                                     Return MyBase.CheckIfCellsAreAvailable(vNumberOfCellsToCheck, vVertical, errorMessage)
                                                                                 End Function)
            ' This copy-back runs only when the executor call returns normally. If an exception is
            ' caught, rErrorMessage keeps the value the caller passed in.
            rErrorMessage = errorMessage
            Return result
        Catch ex As Exception
            ' After logging, control falls off the end of the Function, so Visual Basic returns
            ' False. A failed call therefore looks the same as "cells not available" unless the
            ' caller checks the log.
            Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Base ShowNotImplemented runs through the executor, and exceptions are logged by message
    ''' only.
    ''' </summary>
    Public Overrides Sub ShowNotImplemented()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ShowNotImplemented()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Base CancelCutCopyMode runs through the executor. A failure is logged and not rethrown, so
    ''' callers continue as though the mode was cancelled.
    ''' </summary>
    Public Overrides Sub CancelCutCopyMode()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.CancelCutCopyMode()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Base MaxWindow runs through the executor. A failure only produces a log entry.
    ''' </summary>
    Public Overrides Sub MaxWindow()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.MaxWindow()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the base ChartIsActive result obtained through the executor. On an exception the
    ''' function returns False by default, which callers cannot tell apart from "no chart active".
    ''' </summary>
    Public Overrides Function ChartIsActive() As Boolean
        Try
            Dim result As Boolean = MainThreadExecutor.SyncExecuteOnNewStaThread(Function()
                                                                                     Return MyBase.ChartIsActive()
                                                                                 End Function)
            Return result
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Passes vTitleText into the lambda (a ByVal parameter can be captured directly) and returns
    ''' the base result as an untyped Object. On an exception, Nothing is returned.
    ''' </summary>
    Public Overrides Function AppWnds(vTitleText As String) As Object
        Try
            Dim result As Object = MainThreadExecutor.SyncExecuteOnNewStaThread(Function()
                                                                                    Return MyBase.AppWnds(vTitleText)
                                                                                End Function)
            Return result
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the caption produced by the base method for the given window handle. On an exception
    ''' the result is Nothing, not an empty string, so callers that call string members on it need a
    ''' null check.
    ''' </summary>
    Public Overrides Function GetWindowCaption(hwnd As Integer) As String
        Try
            Dim result As String = MainThreadExecutor.SyncExecuteOnNewStaThread(Function()
                                                                                    Return MyBase.GetWindowCaption(hwnd)
                                                                                End Function)
            Return result
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Starts a printer-switch batch through the executor. It pairs with EndSwitchPrinterBatch, and
    ''' each runs as a separate executor call. If this call fails, the failure is only logged, so a
    ''' later End call gets no signal that Start did not complete.
    ''' </summary>
    Public Overrides Sub StartSwitchPrinterBatch()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.StartSwitchPrinterBatch()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the batch opened by StartSwitchPrinterBatch through its own executor call. Exceptions
    ''' are logged by message only.
    ''' </summary>
    Public Overrides Sub EndSwitchPrinterBatch()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.EndSwitchPrinterBatch()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Calls the shared FastTrackDispatcher on the DMVBLibB Dispatcher type (aliased as mDOM)
    ''' directly on the calling thread, without the executor. The full exception object, not just
    ''' its message, goes to the logger.
    ''' </summary>
    Public Sub UpdateSpreadsheetAndModelingToolExamples()
        Try
            mDOM.FastTrackDispatcher.UpdateSpreadsheetAndModelingToolExamples()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub



    ''' <summary>
    ''' Asks OnlineAssistantConnector to open a fixed help file at the given context id. The id is
    ''' passed unchanged, and any failure is logged with its full exception.
    ''' </summary>
    Public Sub OpenModelingToolpackHelp(contextId As Integer)
        Try
            OnlineAssistantConnector.DoSpawnHelp("RalroMex ToolPack Help.hlp", contextId)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs the base DisplayHotKeyPrint with the library event flag switched off. The flag is
    ''' turned back on afterwards whether the call succeeds or throws.
    ''' </summary>
    Public Sub DisplayHotKeyPrint()
        Try
            ' The flag is cleared before the executor call, so the base routine runs with events
            ' disabled.
            DmEventsOn = False
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.DisplayHotKeyPrint()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        Finally
            ' Sets the flag to True rather than restoring its earlier value, so events end up
            ' enabled even if they were off before this call. The DmEventsOn setter catches its
            ' own exceptions, so this Finally block cannot throw.
            DmEventsOn = True
        End Try
    End Sub

    ''' <summary>
    ''' A write-only switch with no getter: callers can set the library event flag but cannot read
    ''' its current state through Dispatcher.
    ''' </summary>
    Public WriteOnly Property DmEventsOn() As Boolean
        Set(Value As Boolean)
            Try
                ' Writes straight through to the library's public event flag on the calling
                ' thread, not through the executor. A failure is logged with its full exception
                ' and otherwise ignored.
                mDOM.oDMVBLib.iPublic.DMEventsOn = Value
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Set
    End Property
#End Region

#Region "DMVBLibB passthroughs"
    ''' <summary>
    ''' The private forwarders below each call one base method through MyBase, passing every
    ''' argument positionally and returning the base result unchanged. They add no threading or
    ''' exception handling, so exceptions from the base call reach the caller. Because arguments are
    ''' positional, reordering parameters of the same type here would silently send values to the
    ''' wrong base parameter.
    ''' </summary>
    Private Function ForwardRunDMMacro(vIndex As Object, vVar As Object) As Object
        Return MyBase.RunDMMacro(vIndex, vVar)
    End Function

    Private Sub ForwardCaptureGenericUndo(vGenericRange As Range, vUndoRedoDisplayName As String)
        MyBase.CaptureGenericUndo(vGenericRange, vUndoRedoDisplayName)
    End Sub

    Private Sub ForwardRunFastTrackMacro(vIndex As Object)
        MyBase.RunFastTrackMacro(vIndex)
    End Sub

    ''' <summary>
    ''' The default of -1 is supplied here and passed explicitly, so the base method's own default
    ''' for vIndex never takes effect through this wrapper.
    ''' </summary>
    Private Sub ForwardRunCustomMacro(Optional vIndex As Object = -1)
        MyBase.RunCustomMacro(vIndex)
    End Sub

    Private Sub ForwardApplySmartCycleStyle(vCustomSmartCycleNum As Integer, vStyleNum As Integer)
        MyBase.ApplySmartCycleStyle(vCustomSmartCycleNum, vStyleNum)
    End Sub

    ''' <summary>
    ''' The three AdjustYAxis forwarders each declare vForPPTEmbXLC with a default of False and pass
    ''' it on. Changing a default here changes what callers get when they omit the argument.
    ''' </summary>
    Private Sub ForwardAdjustYAxisLinked(Optional vForPPTEmbXLC As Boolean = False)
        MyBase.AdjustYAxisLinked(vForPPTEmbXLC)
    End Sub

    Private Sub ForwardAdjustYAxisTopNFOnlyStd(Optional vForPPTEmbXLC As Boolean = False)
        MyBase.AdjustYAxisTopNFOnlyStd(vForPPTEmbXLC)
    End Sub

    Private Sub ForwardAdjustYAxisTopNFOnlyPercent(Optional vForPPTEmbXLC As Boolean = False)
        MyBase.AdjustYAxisTopNFOnlyPercent(vForPPTEmbXLC)
    End Sub

    ''' <summary>
    ''' rChartDupe is passed ByRef directly to the base method. No lambda is involved, so whatever
    ''' the base writes to it reaches the caller without the copy-and-copy-back needed in
    ''' CheckIfCellsAreAvailable.
    ''' </summary>
    Private Sub ForwardNukeDupedChart(ByRef rChartDupe As Object)
        MyBase.NukeDupedChart(rChartDupe)
    End Sub

    ''' <summary>
    ''' Omitted arguments become an empty name and Nothing here, and those values, not the base
    ''' defaults, are what the base method receives.
    ''' </summary>
    Private Function ForwardQuickGrabSrcLMVar(Optional vNameToUse As String = "", Optional vCurDestSrcLMVar As Object = Nothing) As Object
        Return MyBase.QuickGrabSrcLMVar(vNameToUse, vCurDestSrcLMVar)
    End Function

    Private Function ForwardBuildTableSrcLMVar(vSkipBlankRows As Integer, vSkipBlankCols As Integer, Optional ByVal vNameToUse As String = "", Optional ByVal vHonorColorExceptions As Boolean = False) As Object
        Return MyBase.BuildTableSrcLMVar(vSkipBlankRows, vSkipBlankCols, vNameToUse, vHonorColorExceptions)
    End Function

    Private Function ForwardCopyAndBuildPowerPointTableSrcLMVar(vWorkbookName As String, vRangeAddress As String, vPath As String) As Object
        Return MyBase.CopyAndBuildPowerPointTableSrcLMVar(vWorkbookName, vRangeAddress, vPath)
    End Function

    Private Function ForwardBuildTabbedTableSrcLMVar(vSkipBlankRows As Integer, vSkipBlankCols As Integer, Optional vNameToUse As String = "") As Object
        Return MyBase.BuildTabbedTableSrcLMVar(vSkipBlankRows, vSkipBlankCols, vNameToUse)
    End Function

    Private Function ForwardPromptToImportTabbedTable(vHeaderRows As Integer, vMaxHeaderRows As Integer, vColSpacing As Integer, vFirstColWidthPercentage As Integer, vExistingTabStopsOffPage As Boolean) As Object
        ' The forwarder name differs from its target: it calls
        ' PromptToImportTabbedTableCalledFromXL, passing the five arguments in the same order.
        Return MyBase.PromptToImportTabbedTableCalledFromXL(vHeaderRows, vMaxHeaderRows, vColSpacing, vFirstColWidthPercentage, vExistingTabStopsOffPage)
    End Function

    Private Sub ForwardBasicFileClose(vFileName As String)
        MyBase.BasicFileClose(vFileName)
    End Sub

    Private Function ForwardLoadLMsToSrcFileVar(vSrcFileVar As Object, vSrcLMsVar As Object) As Object
        Return MyBase.LoadLMsToSrcFileVar(vSrcFileVar, vSrcLMsVar)
    End Function

    Private Function ForwardRefreshFileVarA(ByVal vFilesVar As Object, ByVal vLoadLMs As Boolean, Optional ByVal vSrcLMsVar As Object = Nothing) As Object
        Return MyBase.RefreshFileVarA(vFilesVar, vLoadLMs, vSrcLMsVar)
    End Function

    Private Sub ForwardMakePlaceholderOutline(vWidth As Integer, vHeight As Integer, vColor As Integer)
        MyBase.MakePlaceholderOutline(vWidth, vHeight, vColor)
    End Sub

    ''' <summary>
    ''' Passes all twelve arguments in declaration order. The two trailing optionals default to
    ''' Nothing and False in this wrapper.
    ''' </summary>
    Private Function ForwardLocateSourceGroupA(vFileName As String, vPath As String, vFileID As Object, vDMWksName As String, vLandmark As String, vLMFriendly As String, vSheetLevelAddr As String, vReadOnly As Boolean, vActivate As Boolean, vTagIfUntagged As Boolean, Optional vMRUNames As Object = Nothing, Optional ByVal vActivateBestGuess As Boolean = False) As Object
        Return MyBase.LocateSourceGroupA(vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vReadOnly, vActivate, vTagIfUntagged, vMRUNames, vActivateBestGuess)
    End Function

    ''' <summary>
    ''' Same argument list as ForwardLocateSourceGroupA, plus vTryBestGuessIfLandmarkNA placed
    ''' before vActivateBestGuess. Both default to False.
    ''' </summary>
    Private Function ForwardLocateSourceChartA(vFileName As String, vPath As String, vFileID As Object, vDMWksName As String, vLandmark As String, vLMFriendly As String, vSheetLevelAddr As String, vReadOnly As Boolean, vActivate As Boolean, vTagIfUntagged As Boolean, Optional vMRUNames As Object = Nothing, Optional vTryBestGuessIfLandmarkNA As Boolean = False, Optional vActivateBestGuess As Boolean = False) As Object
        Return MyBase.LocateSourceChartA(vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vReadOnly, vActivate, vTagIfUntagged, vMRUNames, vTryBestGuessIfLandmarkNA, vActivateBestGuess)
    End Function

    Private Function ForwardLocateSourceChart(vFileName As String, vPath As String, vDMWksName As String, vLandmark As String, vLMFriendly As String, vSheetLevelAddr As String, vReadOnly As Boolean, vActivate As Boolean, vTagIfUntagged As Boolean) As Object
        Return MyBase.LocateSourceChart(vFileName, vPath, vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vReadOnly, vActivate, vTagIfUntagged)
    End Function

    ''' <summary>
    ''' Here vActivate is an Integer rather than the Boolean used by the group and chart locators.
    ''' It is passed unchanged as the tenth argument.
    ''' </summary>
    Private Function ForwardLocateSourceRangeA(vFileName As String, vPath As String, vFileID As Object, vDMWksName As String, vLandmark As String, vLMFriendly As String, vAddrActual As String, vAddrAdjusted As String, vReadOnly As Boolean, vActivate As Integer, vTagIfUntagged As Boolean, Optional vMRUNames As Object = Nothing, Optional vTryBestGuessIfLandmarkNA As Boolean = False, Optional vActivateBestGuess As Boolean = False) As Object
        Return MyBase.LocateSourceRangeA(vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vAddrActual, vAddrAdjusted, vReadOnly, vActivate, vTagIfUntagged, vMRUNames, vTryBestGuessIfLandmarkNA, vActivateBestGuess)
    End Function

    Private Function ForwardLocateSourceRange(vFileName As String, vPath As String, vDMWksName As String, vLandmark As String, vLMFriendly As String, vAddrActual As String, vAddrAdjusted As String, vReadOnly As Boolean, vActivate As Integer, vTagIfUntagged As Boolean) As Object
        Return MyBase.LocateSourceRange(vFileName, vPath, vDMWksName, vLandmark, vLMFriendly, vAddrActual, vAddrAdjusted, vReadOnly, vActivate, vTagIfUntagged)
    End Function

    Private Function ForwardLocateSourceFileA(vFileName As String, vPath As String, vFileID As Object, Optional vReadOnly As Boolean = False, Optional vMRUNames As Object = Nothing) As Object
        Return MyBase.LocateSourceFileA(vFileName, vPath, vFileID, vReadOnly, vMRUNames)
    End Function

    Private Function ForwardLocateSourceFile(vFileName As String, vPath As String) As Object
        Return MyBase.LocateSourceFile(vFileName, vPath)
    End Function

    ''' <summary>
    ''' Differs from ForwardCloseSource only by the trailing optional vMRUNames, which defaults to
    ''' Nothing and is passed on.
    ''' </summary>
    Private Sub ForwardCloseSource2(vFileName As String, vBlankName As String, vXLCalc As Integer, vXLAlerts As Boolean, vXLSaveCalc As Boolean, vChangedCalcs As Boolean, vJustResetCalcs As Boolean, Optional vMRUNames As Object = Nothing)
        MyBase.CloseSource2(vFileName, vBlankName, vXLCalc, vXLAlerts, vXLSaveCalc, vChangedCalcs, vJustResetCalcs, vMRUNames)
    End Sub

    Private Sub ForwardCloseSource(vFileName As String, vBlankName As String, vXLCalc As Integer, vXLAlerts As Boolean, vXLSaveCalc As Boolean, vChangedCalcs As Boolean, vJustResetCalcs As Boolean)
        MyBase.CloseSource(vFileName, vBlankName, vXLCalc, vXLAlerts, vXLSaveCalc, vChangedCalcs, vJustResetCalcs)
    End Sub

    Private Function ForwardGetCellText(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String) As Object
        Return MyBase.GetCellText(vWkbName, vSheetLevelAddr, vPath, vFileID)
    End Function

    Private Function ForwardOpenWordTableSrcLMVar(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String, vSkipBlankRows As Boolean, vSkipBlankCols As Boolean, Optional vNameToUse As String = "") As Object
        Return MyBase.OpenWordTableSrcLMVar(vWkbName, vSheetLevelAddr, vPath, vFileID, vSkipBlankRows, vSkipBlankCols, vNameToUse)
    End Function

    Private Function ForwardOpenTabbedTableSrcLMVar(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String, vSkipBlankRows As Boolean, vSkipBlankCols As Boolean, Optional vNameToUse As String = "") As Object
        Return MyBase.OpenTabbedTableSrcLMVar(vWkbName, vSheetLevelAddr, vPath, vFileID, vSkipBlankRows, vSkipBlankCols, vNameToUse)
    End Function

    Private Function ForwardOpenRangeTableVar(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String, vSkipBlankRows As Boolean, vSkipBlankCols As Boolean) As Object
        Return MyBase.OpenRangeTableVar(vWkbName, vSheetLevelAddr, vPath, vFileID, vSkipBlankRows, vSkipBlankCols)
    End Function

    ''' <summary>
    ''' vForPPT defaults to False and vHeightWidthRatio to 0, and both are always passed explicitly.
    ''' The base result comes back as an Integer.
    ''' </summary>
    Private Function ForwardCopyOpenRangePicture2(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String, vBlackFonts As Integer, vRemoveOSBorder As Boolean, Optional ByVal vForPPT As Boolean = False, Optional vHeightWidthRatio As Double = 0) As Integer
        Return MyBase.CopyOpenRangePicture2(vWkbName, vSheetLevelAddr, vPath, vFileID, vBlackFonts, vRemoveOSBorder, vForPPT, vHeightWidthRatio)
    End Function

    ''' <summary>
    ''' Three ByRef parameters (rCopyResult, rChartDupe, rOrigChart) pass straight through, so the
    ''' base method can return the copy result and chart references to the caller alongside the
    ''' Object it returns.
    ''' </summary>
    Private Function ForwardCopyOpenChartPicture(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String, ByRef rCopyResult As Integer, Optional ByVal vRemoveOSBorder As Boolean = False, Optional ByVal vForPPT As Boolean = False, Optional ByRef rChartDupe As Object = Nothing, Optional ByRef rOrigChart As Object = Nothing) As Object
        Return MyBase.CopyOpenChartPicture(vWkbName, vSheetLevelAddr, vPath, vFileID, rCopyResult, vRemoveOSBorder, vForPPT, rChartDupe, rOrigChart)
    End Function

    ''' <summary>
    ''' rCopyResult and rOrigGroup are passed ByRef, so the base method's writes to them reach the
    ''' caller. The Boolean result is returned as is.
    ''' </summary>
    Private Function ForwardCopyOpenGroupPicture(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String, ByRef rCopyResult As Integer, Optional vRemoveOSBorder As Boolean = False, Optional ByRef rOrigGroup As Object = Nothing) As Boolean
        Return MyBase.CopyOpenGroupPicture(vWkbName, vSheetLevelAddr, vPath, vFileID, rCopyResult, vRemoveOSBorder, rOrigGroup)
    End Function

    ''' <summary>
    ''' vResetScreenupdating defaults to True in this wrapper and is always passed to the base
    ''' method.
    ''' </summary>
    Private Function ForwardCopyOpenRangeEmbXLS(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String, vBlackFonts As Integer, vRemoveOSBorder As Boolean, vTempXLSFullName As String, Optional ByVal vResetScreenupdating As Boolean = True) As Integer
        Return MyBase.CopyOpenRangeEmbXLS(vWkbName, vSheetLevelAddr, vPath, vFileID, vBlackFonts, vRemoveOSBorder, vTempXLSFullName, vResetScreenupdating)
    End Function

    Private Function ForwardCopyOpenRangeEmbXLC(vFromWkbName As String, vFromSheetLevelAddr As String, vToEmbChartWkbName As String, vPath As String, vFileID As String) As Integer
        Return MyBase.CopyOpenRangeEmbXLC(vFromWkbName, vFromSheetLevelAddr, vToEmbChartWkbName, vPath, vFileID)
    End Function

    Private Function ForwardCopyOpenRangeMSGraph(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String) As Object
        Return MyBase.CopyOpenRangeMSGraph(vWkbName, vSheetLevelAddr, vPath, vFileID)
    End Function

    Private Function ForwardCopyOpenRangeMSGraph2(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String) As Object
        Return MyBase.CopyOpenRangeMSGraph2(vWkbName, vSheetLevelAddr, vPath, vFileID)
    End Function

    ''' <summary>
    ''' rDataRangeAddr is ByRef, so the data range address set by the base method is visible to the
    ''' caller after the call.
    ''' </summary>
    Private Function ForwardCopyOpenRangeXL2007Chart(vFromWkbName As String, vFromSheetLevelAddr As String, vPath As String, vFileID As String, vToEmbChartWkbName As String, ByRef rDataRangeAddr As String) As Integer
        Return MyBase.CopyOpenRangeXL2007Chart(vFromWkbName, vFromSheetLevelAddr, vPath, vFileID, vToEmbChartWkbName, rDataRangeAddr)
    End Function

    Private Sub ForwardCloseOpenWkb(vWkbName As String)
        MyBase.CloseOpenWkb(vWkbName)
    End Sub

    Private Function ForwardActivateOpenRange(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String) As Boolean
        Return MyBase.ActivateOpenRange(vWkbName, vSheetLevelAddr, vPath, vFileID)
    End Function

    Private Function ForwardActivateOpenChart(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String) As Boolean
        Return MyBase.ActivateOpenChart(vWkbName, vSheetLevelAddr, vPath, vFileID)
    End Function

    Private Function ForwardActivateOpenShape(vWkbName As String, vSheetLevelAddr As String, vPath As String, vFileID As String) As Boolean
        Return MyBase.ActivateOpenShape(vWkbName, vSheetLevelAddr, vPath, vFileID)
    End Function

    Private Function ForwardSelectionAddrs(vSrcFileNames As Object) As Object
        Return MyBase.SelectionAddrs(vSrcFileNames)
    End Function

    Private Function ForwardChartSeriesTextVars(vWkbName As String, vChartName As String, vSeriesNum As Integer) As Object
        Return MyBase.ChartSeriesTextVars(vWkbName, vChartName, vSeriesNum)
    End Function

    Private Sub ForwardReHideSrcFile(vFileName As String)
        MyBase.ReHideSrcFile(vFileName)
    End Sub

    Private Function ForwardChartSourceSheetName(vOpenWkbName As String, vChartSheetName As String) As String
        Return MyBase.ChartSourceSheetName(vOpenWkbName, vChartSheetName)
    End Function

    Private Sub ForwardApplyBorderColor(Optional vColor As Integer = -1)
        MyBase.ApplyBorderColor(vColor)
    End Sub

    Private Sub ForwardApplyFillColor(Optional vColor As Integer = -1)
        MyBase.ApplyFillColor(vColor)
    End Sub

    Private Sub ForwardApplyTextColor(Optional vColor As Integer = -1)
        MyBase.ApplyTextColor(vColor)
    End Sub
    ''' <summary>
    ''' Builds a list of colors...
    ''' </summary>
    Private Sub ForwardPopulateDMColorMenu(Optional vWhichMenu As Integer = 0,
                                    Optional vPopup As Microsoft.Office.Core.CommandBarPopup = Nothing,
                                    Optional ByVal vClearExisting As Boolean = False)
        ' When called with no arguments, this passes menu 0, a Nothing popup and no clearing to
        ' the base method.
        MyBase.PopulateDMColorMenu(vWhichMenu, vPopup, vClearExisting)
    End Sub

    ''' <summary>
    ''' Unlike most forwarders, which return Object, this one returns the typed
    ''' BelroRen.LinkItemPieceCollection from the base method.
    ''' </summary>
    Private Function ForwardDMXLinkExportLinkInfoFromWkb(ByVal vWkb As Workbook) As BelroRen.LinkItemPieceCollection
        Return MyBase.DMXLinkExportLinkInfoFromWkb(vWkb)
    End Function

    Private Function ForwardDMXLinkUpdateFromIE5(ByVal vSourceInfo As String,
                                            ByVal vIsInTableMode As Boolean,
                                            Optional ByVal vNewOperator As String = "",
                                            Optional ByVal vMoveDown As Boolean = True,
                                                     Optional ByRef rErrMsg As String = "",
                                                     Optional ByVal vReplaceContents As Boolean = False,
                                                     Optional ByRef rCellContents As String = "",
                                                     Optional ByVal visContext As Boolean = False,
                                                     Optional ByRef rTransferOption As Integer = 0,
                                                     Optional ByRef rChooseOperator As Boolean = False,
                                            Optional ByVal vStyleVar As Object = Nothing) As Boolean
        ' rErrMsg, rCellContents, rTransferOption and rChooseOperator are ByRef. They are passed
        ' directly, so every value the base method writes back reaches the caller. The Boolean
        ' result is returned unchanged.
        Return MyBase.DMXLinkUpdateFromIE5(vSourceInfo, vIsInTableMode, vNewOperator, vMoveDown, rErrMsg, vReplaceContents, rCellContents, visContext, rTransferOption, rChooseOperator, vStyleVar)
    End Function

    Private Function ForwardUpdateFromXLinkApp(ByVal vFormula As String, ByVal vLinkedPartsVar As Object, _
                           Optional ByVal vMoveDown As Boolean = True, Optional ByRef rErrMsg As String = "") As Boolean
        ' Forwards the formula, linked parts, move-down flag and ByRef error message. On return,
        ' rErrMsg holds whatever the base method wrote.
        Return MyBase.UpdateFromXLinkApp(vFormula, vLinkedPartsVar, vMoveDown, rErrMsg)
    End Function

    Private Function ForwardUpdateFromXLinkApp2(ByVal vFormula As String, ByVal vLinkedPartsVar As Object, _
                           Optional ByVal vMoveDown As Boolean = True, Optional ByRef rErrMsg As String = "", _
                           Optional ByVal vReplaceContents As Boolean = False, _
                           Optional ByRef rCellContents As String = "") As Boolean
        ' Extends ForwardUpdateFromXLinkApp with vReplaceContents (default False) and the ByRef
        ' rCellContents. Both are passed on to UpdateFromXLinkApp2.
        Return MyBase.UpdateFromXLinkApp2(vFormula, vLinkedPartsVar, vMoveDown, rErrMsg, vReplaceContents, rCellContents)
    End Function

#End Region

End Class
