' Runs each spreadsheet-source operation that the base dispatcher exposes through
' MainThreadExecutor.SyncExecuteOnNewStaThread, so every override here hands the matching MyBase
' call to the executor inside a lambda instead of calling it directly. All overrides share one
' shape: wrap the base call, return its result, and on any exception log the message and fall out
' of the Try. A Visual Basic Function that ends without a Return yields its type's default, so on
' failure a caller receives Nothing, 0 or False and never sees the exception. Overrides with ByRef
' parameters copy them into locals before the call and copy them back afterward.
Option Strict Off
Option Explicit On

Imports EvtaTra.Utilities

Imports DMFastTrack_NET
Imports DMModelingToolPack_NET

Partial Public Class Dispatcher
    Inherits DispatcherBase
    Implements BelreVo.Interop.CoiDirector.ICoiComponent

#Region "Interface to LinkXL dispatcher"
    ''' <summary>
    ''' The lambda captures all ten arguments and passes them to the base method by position, so a
    ''' new parameter has to be added both to this signature and to the lambda's call, in the same
    ''' order.
    ''' </summary>
    Public Overrides Function LocateSourceRange(ByVal vFileName As String, ByVal vPath As String, ByVal vDMWksName As String, _
            ByVal vLandmark As String, ByVal vLMFriendly As String, _
            ByVal vAddrActual As String, ByVal vAddrAdjusted As String, ByVal vReadOnly As Boolean, _
            ByVal vActivate As Integer, ByVal vTagIfUntagged As Boolean) As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.LocateSourceRange(vFileName, vPath, vDMWksName, _
                vLandmark, vLMFriendly, vAddrActual, vAddrAdjusted, vReadOnly, vActivate, vTagIfUntagged))
        Catch s_e As Exception
            ' The log gets only the exception's Message, not its type or stack trace; control then
            ' leaves the Try without a Return, so the function yields Nothing.
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' The lambda forwards the optional arguments explicitly, so a caller that leaves out vReadOnly
    ''' or vMRUNames sends False and Nothing into the base call.
    ''' </summary>
    Public Overrides Function LocateSourceFileA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, Optional ByVal vReadOnly As Boolean = False, Optional ByVal vMRUNames As Object = Nothing) As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.LocateSourceFileA(vFileName, vPath, vFileID, vReadOnly, vMRUNames))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' On failure this returns Nothing, which is the same value a caller gets from a base result of
    ''' Nothing.
    ''' </summary>
    Public Overrides Function LocateSourceFile(ByVal vFileName As String, ByVal vPath As String) As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.LocateSourceFile(vFileName, vPath))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' Being a Sub, this returns nothing: if the base call throws, the log entry is the only trace
    ''' and the caller goes on as though the close had finished.
    ''' </summary>
    Public Overrides Sub CloseSource2(ByVal vFileName As String, ByVal vBlankName As String, _
            ByVal vXLCalc As Integer, ByVal vXLAlerts As Boolean, ByVal vXLSaveCalc As Boolean, ByVal vChangedCalcs As Boolean, _
            ByVal vJustResetCalcs As Boolean, Optional ByVal vMRUNames As Object = Nothing)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CloseSource2(vFileName, vBlankName, _
                vXLCalc, vXLAlerts, vXLSaveCalc, vChangedCalcs, vJustResetCalcs, vMRUNames))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Sub
    ''' <summary>
    ''' This takes the same arguments as CloseSource2 except vMRUNames, and it forwards to its own
    ''' base overload, so a change to one of the two wrappers does not reach the other.
    ''' </summary>
    Public Overrides Sub CloseSource(ByVal vFileName As String, ByVal vBlankName As String, _
            ByVal vXLCalc As Integer, ByVal vXLAlerts As Boolean, ByVal vXLSaveCalc As Boolean, _
            ByVal vChangedCalcs As Boolean, ByVal vJustResetCalcs As Boolean)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CloseSource(vFileName, vBlankName, _
                vXLCalc, vXLAlerts, vXLSaveCalc, vChangedCalcs, vJustResetCalcs))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Sub
    ''' <summary>
    ''' vFileID is a String here, while LocateSourceFileA takes it as Object; each wrapper passes it
    ''' on with its own declared type.
    ''' </summary>
    Public Overrides Function GetCellText(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.GetCellText(vWkbName, vSheetLevelAddr, vPath, vFileID))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' vNameToUse defaults to an empty string at this level, and that value goes to the base method
    ''' whenever the caller leaves it out.
    ''' </summary>
    Public Overrides Function OpenWordTableSrcLMVar(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String, ByVal vSkipBlankRows As Boolean, ByVal vSkipBlankCols As Boolean, Optional ByVal vNameToUse As String = "") As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OpenWordTableSrcLMVar(vWkbName, vSheetLevelAddr, vPath, vFileID, _
                vSkipBlankRows, vSkipBlankCols, vNameToUse))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    Public Overrides Function OpenTabbedTableSrcLMVar(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String, ByVal vSkipBlankRows As Boolean, ByVal vSkipBlankCols As Boolean, Optional ByVal vNameToUse As String = "") As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OpenTabbedTableSrcLMVar(vWkbName, vSheetLevelAddr, vPath, vFileID, _
                vSkipBlankRows, vSkipBlankCols, vNameToUse))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    Public Overrides Function OpenRangeTableVar(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String, ByVal vSkipBlankRows As Boolean, ByVal vSkipBlankCols As Boolean) As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OpenRangeTableVar(vWkbName, vSheetLevelAddr, vPath, vFileID, _
                vSkipBlankRows, vSkipBlankCols))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' The Integer result falls back to 0 on failure, and a caller cannot tell that apart from a
    ''' base call that itself returned 0.
    ''' </summary>
    Public Overrides Function CopyOpenRangePicture2(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String, ByVal vBlackFonts As Integer, ByVal vRemoveOSBorder As Boolean, Optional ByVal vForPPT As Boolean = False, Optional ByVal vHeightWidthRatio As Double = 0) As Integer
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.CopyOpenRangePicture2(vWkbName, vSheetLevelAddr, vPath, _
                vFileID, vBlackFonts, vRemoveOSBorder, vForPPT, vHeightWidthRatio))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function

    ''' <summary>
    ''' Three parameters are ByRef here, so the body uses the local copy-in and copy-back pattern
    ''' instead of handing them to the lambda directly.
    ''' </summary>
    Public Overrides Function CopyOpenChartPicture(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String, ByRef rCopyResult As Integer, Optional ByVal vRemoveOSBorder As Boolean = False, Optional ByVal vForPPT As Boolean = False, _
        Optional ByRef rChartDupe As Object = Nothing, Optional ByRef rOrigChart As Object = Nothing) As Object
        Try
            ' Visual Basic does not let a lambda refer to a ByRef parameter, so the values are
            ' copied into locals. The closure captures these locals as variables, so whatever the
            ' base method writes through its own ByRef parameters lands in them.
            Dim copyResult As Integer = rCopyResult
            Dim chartDupe As Object = rChartDupe
            Dim origChart As Object = rOrigChart
            Dim result As Object = MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.CopyOpenChartPicture(vWkbName, vSheetLevelAddr, _
                vPath, vFileID, copyResult, vRemoveOSBorder, vForPPT, chartDupe, origChart))
            ' The copy-back runs only when the executor returns without throwing. On an exception
            ' the Catch skips these lines, so rCopyResult, rChartDupe and rOrigChart keep the
            ' values they had on entry.
            rCopyResult = copyResult
            rChartDupe = chartDupe
            rOrigChart = origChart
            Return result
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' This follows the same ByRef pattern as CopyOpenChartPicture with two outputs. On failure it
    ''' returns False, and rCopyResult and rOrigGroup keep their incoming values.
    ''' </summary>
    Public Overrides Function CopyOpenGroupPicture(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String, ByRef rCopyResult As Integer, Optional ByVal vRemoveOSBorder As Boolean = False, Optional ByRef rOrigGroup As Object = Nothing) As Boolean
        Try
            Dim copyResult As Integer = rCopyResult
            Dim origGroup As Object = rOrigGroup
            Dim result As Boolean = MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.CopyOpenGroupPicture(vWkbName, vSheetLevelAddr, vPath, _
                vFileID, copyResult, vRemoveOSBorder, origGroup))
            rCopyResult = copyResult
            rOrigGroup = origGroup
            Return result
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' vResetScreenupdating defaults to True here, unlike most optional flags in this class, and
    ''' that default is what the base method receives when the caller leaves it out.
    ''' </summary>
    Public Overrides Function CopyOpenRangeEmbXLS(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String, ByVal vBlackFonts As Integer, ByVal vRemoveOSBorder As Boolean, ByVal vTempXLSFullName As String, Optional ByVal vResetScreenupdating As Boolean = True) As Integer
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.CopyOpenRangeEmbXLS(vWkbName, vSheetLevelAddr, vPath, _
                vFileID, vBlackFonts, vRemoveOSBorder, vTempXLSFullName, vResetScreenupdating))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' There is no vSheetLevelAddr-style target here: the source range is named by vFromWkbName and
    ''' vFromSheetLevelAddr, the target by vToEmbChartWkbName. The wrapper passes all five arguments
    ''' through unchanged.
    ''' </summary>
    Public Overrides Function CopyOpenRangeEmbXLC(ByVal vFromWkbName As String, ByVal vFromSheetLevelAddr As String, ByVal vToEmbChartWkbName As String, ByVal vPath As String, ByVal vFileID As String) As Integer
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.CopyOpenRangeEmbXLC(vFromWkbName, vFromSheetLevelAddr, vToEmbChartWkbName, vPath, vFileID))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' This wrapper and CopyOpenRangeMSGraph2 take identical arguments but call different base
    ''' methods, so they have to stay separate overrides.
    ''' </summary>
    Public Overrides Function CopyOpenRangeMSGraph(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String) As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.CopyOpenRangeMSGraph(vWkbName, vSheetLevelAddr, vPath, vFileID))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    Public Overrides Function CopyOpenRangeMSGraph2(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String) As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.CopyOpenRangeMSGraph2(vWkbName, vSheetLevelAddr, vPath, vFileID))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' rDataRangeAddr is round-tripped through the local dataRangeAddr. For example, if the base
    ''' method sets the address, the caller's string is replaced after the call; if the call throws,
    ''' the caller's original string is left as it was and the result is 0.
    ''' </summary>
    Public Overrides Function CopyOpenRangeXL2007Chart(ByVal vFromWkbName As String, ByVal vFromSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String, ByVal vToEmbChartWkbName As String, ByRef rDataRangeAddr As String) As Integer
        Try
            Dim dataRangeAddr As String = rDataRangeAddr
            Dim result As Integer = MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.CopyOpenRangeXL2007Chart(vFromWkbName, vFromSheetLevelAddr, _
                vPath, vFileID, vToEmbChartWkbName, dataRangeAddr))
            rDataRangeAddr = dataRangeAddr
            Return result
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' Any failure while closing is only logged, so the caller cannot tell whether the workbook is
    ''' still open.
    ''' </summary>
    Public Overrides Sub CloseOpenWkb(ByVal vWkbName As String)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CloseOpenWkb(vWkbName))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Sub
    ''' <summary>
    ''' This and the two Activate overrides below return False on failure, the same value as a base
    ''' call that reports no activation.
    ''' </summary>
    Public Overrides Function ActivateOpenRange(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String) As Boolean
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ActivateOpenRange(vWkbName, vSheetLevelAddr, vPath, vFileID))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    Public Overrides Function ActivateOpenChart(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String) As Boolean
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ActivateOpenChart(vWkbName, vSheetLevelAddr, vPath, vFileID))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    Public Overrides Function ActivateOpenShape(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, _
        ByVal vFileID As String) As Boolean
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ActivateOpenShape(vWkbName, vSheetLevelAddr, vPath, vFileID))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' With no arguments, the lambda captures only the instance, and a failure makes the count read
    ''' as 0.
    ''' </summary>
    Public Overrides Function TotalNames() As Integer
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.TotalNames())
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' vSrcFileNames is passed straight to the base method, with no check or conversion of the
    ''' Object in this wrapper.
    ''' </summary>
    Public Overrides Function SelectionAddrs(ByVal vSrcFileNames As Object) As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.SelectionAddrs(vSrcFileNames))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
#End Region

#Region "Coi Octopus"
    ''' <summary>
    ''' The wrapper does not check vSeriesNum's range; any out-of-range value goes to the base
    ''' method, and an exception from there turns into a logged message and Nothing.
    ''' </summary>
    Public Overrides Function ChartSeriesTextVars(ByVal vWkbName As String, ByVal vChartName As String, ByVal vSeriesNum As Integer) As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ChartSeriesTextVars(vWkbName, vChartName, vSeriesNum))
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Function
    ''' <summary>
    ''' This takes no arguments and returns nothing, so a failure inside the base formatting pass
    ''' shows up only in the log.
    ''' </summary>
    Public Overrides Sub ApplyTableFormattingRules()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplyTableFormattingRules())
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Like ApplyTableFormattingRules, this wrapper lets the caller continue after an exception,
    ''' with only the logged message to show the palette may not have been applied.
    ''' </summary>
    Public Overrides Sub ApplyStandardColorPalette()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplyStandardColorPalette())
        Catch s_e As Exception
            Logger.LogError(s_e.Message)
        End Try
    End Sub
#End Region

End Class
