' Overrides chart, table, print-area, file and landmark-location operations of DispatcherBase so
' that each runs its base implementation through MainThreadExecutor.SyncExecuteOnNewStaThread
' instead of calling it directly. Every override wraps the MyBase call in a lambda, forwards its
' arguments unchanged and in declared order, and for functions returns whatever the executor hands
' back. Any exception from the executor or the base call is caught in the override. Only its
' message is passed to Logger.LogError, with a fixed location label and the member name, and
' nothing is rethrown. A caller can therefore spot a failure only through the return value, or not
' at all for subs.
Imports RensaLor.PowerPointConstants
Imports RensaLor.XLAllConstants
Imports EvtaTra.Utilities
Imports DMUtilities
Imports DMUtilities.DMUtilitiesClass
Imports BelreVo.Interop.CoiDirector
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Word

Partial Public Class Dispatcher
  Inherits DispatcherBase

#Region "Interface Methods"

  ''' <summary>
  ''' The override does not return until SyncExecuteOnNewStaThread returns. The base sub runs inside
  ''' the lambda, so its side effects are complete by then, unless an exception diverted control to
  ''' the Catch.
  ''' </summary>
  Public Overrides Sub ResizeChartToPPTPL()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ResizeChartToPPTPL())
    Catch ex As Exception
      ' Only ex.Message reaches the log, with Nothing as the second argument, so the exception
      ' type and stack trace are lost. The two trailing arguments are constants that identify this
      ' member in the log.
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 2962, "ResizeChartToPPTPL")
    End Try
  End Sub

  ''' <summary>
  ''' Has the same shape as the other subs here: no arguments, a lambda around the base call, and a
  ''' log-and-swallow Catch.
  ''' </summary>
  Public Overrides Sub InsertStdChart()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.InsertStdChart())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 2973, "InsertStdChart")
    End Try
  End Sub

  ''' <summary>
  ''' The lambda captures vForPPTEmbXLC and passes it to the base as is. Whatever value the call
  ''' site supplied, including the False default, is what the base sees.
  ''' </summary>
  Public Overrides Sub AdjustYAxisLinked(Optional vForPPTEmbXLC As Boolean = False)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.AdjustYAxisLinked(vForPPTEmbXLC))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 2984, "AdjustYAxisLinked")
    End Try
  End Sub

  ''' <summary>
  ''' Has the same forwarding as AdjustYAxisLinked, with the single Boolean flag handed through
  ''' untouched.
  ''' </summary>
  Public Overrides Sub AdjustYAxisTopNFOnlyStd(Optional vForPPTEmbXLC As Boolean = False)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.AdjustYAxisTopNFOnlyStd(vForPPTEmbXLC))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 2995, "AdjustYAxisTopNFOnlyStd")
    End Try
  End Sub

  Public Overrides Sub AdjustYAxisTopNFOnlyPercent(Optional vForPPTEmbXLC As Boolean = False)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.AdjustYAxisTopNFOnlyPercent(vForPPTEmbXLC))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3006, "AdjustYAxisTopNFOnlyPercent")
    End Try
  End Sub

  ''' <summary>
  ''' A failure here is only logged. Callers that follow with one of the Paste…ForCharts overrides
  ''' get no signal that this step did not complete.
  ''' </summary>
  Public Overrides Sub CopyChartInfo()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CopyChartInfo())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3017, "CopyChartInfo")
    End Try
  End Sub

  ''' <summary>
  ''' Each Paste…ForCharts override below is an independent wrapper. None of them checks whether
  ''' CopyChartInfo succeeded before delegating.
  ''' </summary>
  Public Overrides Sub PasteAllFormattingForCharts()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.PasteAllFormattingForCharts())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3028, "PasteAllFormattingForCharts")
    End Try
  End Sub

  Public Overrides Sub PasteChartSizingForCharts()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.PasteChartSizingForCharts())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3039, "PasteChartSizingForCharts")
    End Try
  End Sub

  Public Overrides Sub PasteBordersForCharts()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.PasteBordersForCharts())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3050, "PasteBordersForCharts")
    End Try
  End Sub

  Public Overrides Sub PasteAxesAndGridlinesForCharts()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.PasteAxesAndGridlinesForCharts())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3061, "PasteAxesAndGridlinesForCharts")
    End Try
  End Sub

  Public Overrides Sub PasteFontsAndTextSizeForCharts()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.PasteFontsAndTextSizeForCharts())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3072, "PasteFontsAndTextSizeForCharts")
    End Try
  End Sub

  Public Overrides Sub PasteAreaFillsForCharts()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.PasteAreaFillsForCharts())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3083, "PasteAreaFillsForCharts")
    End Try
  End Sub

  ''' <summary>
  ''' Like the paste wrappers, this sub returns normally even when the base call throws, because the
  ''' Catch only logs.
  ''' </summary>
  Public Overrides Sub ApplySourceChartFormattingForCharts()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplySourceChartFormattingForCharts())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3094, "ApplySourceChartFormattingForCharts")
    End Try
  End Sub

  ''' <summary>
  ''' The Integer result comes from the generic Of Integer overload. If an exception is caught,
  ''' control falls through to End Function without a Return, so the caller gets 0, the Integer
  ''' default.
  ''' </summary>
  Public Overrides Function ResizeChartToPPTPLOnEmbXLC() As Integer
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Integer)(Function() MyBase.ResizeChartToPPTPLOnEmbXLC())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3105, "ResizeChartToPPTPLOnEmbXLC")
    End Try
  End Function

  ''' <summary>
  ''' Uses the Of Object overload. On a caught exception the function ends without a Return and
  ''' yields Nothing.
  ''' </summary>
  Public Overrides Function SheetPrintAreaSrcLMsVar() As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.SheetPrintAreaSrcLMsVar())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3116, "SheetPrintAreaSrcLMsVar")
    End Try
  End Function

  ''' <summary>
  ''' Has the same contract as SheetPrintAreaSrcLMsVar: the executor's Object result is returned on
  ''' success, and Nothing after a logged failure.
  ''' </summary>
  Public Overrides Function BookPrintAreaSrcLMsVar() As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.BookPrintAreaSrcLMsVar())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3127, "BookPrintAreaSrcLMsVar")
    End Try
  End Function

  ''' <summary>
  ''' Visual Basic does not allow a ByRef parameter inside a lambda, so the value is first copied
  ''' into a local that the lambda can capture. The base parameter is ByRef as well, so the base can
  ''' replace that captured local, and the copy-back afterwards passes any replacement out to the
  ''' caller.
  ''' </summary>
  Public Overrides Sub NukeDupedChart(ByRef rChartDupe As Object)
    Try
      Dim chartDupe As Object = rChartDupe
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.NukeDupedChart(chartDupe))
      ' This assignment is skipped when an exception is thrown. In that case rChartDupe keeps
      ' exactly the value the caller passed in.
      rChartDupe = chartDupe
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3140, "NukeDupedChart")
    End Try
  End Sub

  ''' <summary>
  ''' Both optional arguments are forwarded explicitly, even when the caller left them at the empty
  ''' string and Nothing.
  ''' </summary>
  Public Overrides Function QuickGrabSrcLMVar(Optional vNameToUse As String = "", Optional vCurDestSrcLMVar As Object = Nothing) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.QuickGrabSrcLMVar(vNameToUse, vCurDestSrcLMVar))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3152, "QuickGrabSrcLMVar")
    End Try
  End Function

  ''' <summary>
  ''' Four values are forwarded in declared order. Because vSkipBlankRows and vSkipBlankCols are
  ''' both Integer, swapping them in the lambda would still compile.
  ''' </summary>
  Public Overrides Function BuildTableSrcLMVar(ByVal vSkipBlankRows As Integer, ByVal vSkipBlankCols As Integer, Optional vNameToUse As String = "", Optional vHonorColorExceptions As Boolean = False) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.BuildTableSrcLMVar(vSkipBlankRows, vSkipBlankCols, vNameToUse, vHonorColorExceptions))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3164, "BuildTableSrcLMVar")
    End Try
  End Function

  ''' <summary>
  ''' The base member is a Sub, but it is run through the generic Of Object overload by wrapping it
  ''' in a multi-line Function. The Object that comes back is ignored here.
  ''' </summary>
  Public Overrides Sub ClearRedoStack()
    Try
      ' The lambda has to return a value to fit Of Object. O is never assigned, so it returns
      ' Nothing after the base call completes.
      MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function()
                                                                MyBase.ClearRedoStack()
                                                                Dim O As Object
                                                                Return O
                                                              End Function)
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3175, "ClearRedoStack")
    End Try
  End Sub

  ''' <summary>
  ''' All three String arguments are forwarded unchanged. Any validation of the workbook name, range
  ''' address or path is left to the base.
  ''' </summary>
  Public Overrides Function CopyAndBuildPowerPointTableSrcLMVar(ByVal vWorkbookName As String, ByVal vRangeAddress As String, ByVal vPath As String) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.CopyAndBuildPowerPointTableSrcLMVar(vWorkbookName, vRangeAddress, vPath))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3186, "CopyAndBuildPowerPointTableSrcLMVar")
    End Try
  End Function

  ''' <summary>
  ''' Matches BuildTableSrcLMVar but has no colour-exception flag. The optional name defaults to the
  ''' empty string when omitted.
  ''' </summary>
  Public Overrides Function BuildTabbedTableSrcLMVar(vSkipBlankRows As Integer, vSkipBlankCols As Integer, Optional vNameToUse As String = "") As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.BuildTabbedTableSrcLMVar(vSkipBlankRows, vSkipBlankCols, vNameToUse))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3198, "BuildTabbedTableSrcLMVar")
    End Try
  End Function

  ''' <summary>
  ''' Five positional arguments are forwarded: four Integers followed by one Boolean. The Integers
  ''' share a type, so reordering them in the lambda would go unnoticed by the compiler.
  ''' </summary>
  Public Overrides Function PromptToImportTabbedTableCalledFromXL(ByVal vHeaderRows As Integer, ByVal vMaxHeaderRows As Integer, ByVal vColSpacing As Integer, ByVal vFirstColWidthPercentage As Integer, ByVal vExistingTabStopsOffPage As Boolean) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.PromptToImportTabbedTableCalledFromXL(vHeaderRows, vMaxHeaderRows, vColSpacing, vFirstColWidthPercentage, vExistingTabStopsOffPage))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3214, "PromptToImportTabbedTableCalledFromXL")
    End Try
  End Function

  ''' <summary>
  ''' A failure to close is only logged, so callers proceed as if the file were closed.
  ''' </summary>
  Public Overrides Sub BasicFileClose(ByVal vFileName As String)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.BasicFileClose(vFileName))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3225, "BasicFileClose")
    End Try
  End Sub

  ''' <summary>
  ''' Both Object arguments are passed through by value. Whatever the base does with them is
  ''' reflected only in the returned Object, which is Nothing after a caught exception.
  ''' </summary>
  Public Overrides Function LoadLMsToSrcFileVar(ByVal vSrcFileVar As Object, ByVal vSrcLMsVar As Object) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.LoadLMsToSrcFileVar(vSrcFileVar, vSrcLMsVar))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3236, "LoadLMsToSrcFileVar")
    End Try
  End Function

  ''' <summary>
  ''' vSrcLMsVar defaults to Nothing here and is forwarded even when omitted, alongside the vLoadLMs
  ''' flag.
  ''' </summary>
  Public Overrides Function RefreshFileVarA(ByVal vFilesVar As Object, ByVal vLoadLMs As Boolean, Optional vSrcLMsVar As Object = Nothing) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.RefreshFileVarA(vFilesVar, vLoadLMs, vSrcLMsVar))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3248, "RefreshFileVarA")
    End Try
  End Function

  ''' <summary>
  ''' Width, height and colour are forwarded as plain Integers with no range checks in this
  ''' override.
  ''' </summary>
  Public Overrides Sub MakePlaceholderOutline(ByVal vWidth As Integer, ByVal vHeight As Integer, ByVal vColor As Integer)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.MakePlaceholderOutline(vWidth, vHeight, vColor))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3259, "MakePlaceholderOutline")
    End Try
  End Sub

  ''' <summary>
  ''' Has the same no-argument sub pattern as MakePlaceholderOutline but takes no dimensions.
  ''' </summary>
  Public Overrides Sub MakeTableOutline()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.MakeTableOutline())
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3270, "MakeTableOutline")
    End Try
  End Sub

  ''' <summary>
  ''' Twelve arguments are forwarded positionally. Several adjacent parameters are Boolean
  ''' (vReadOnly, vActivate, vTagIfUntagged), so any reordering in the lambda compiles silently and
  ''' changes behaviour.
  ''' </summary>
  Public Overrides Function LocateSourceGroupA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vSheetLevelAddr As String, ByVal vReadOnly As Boolean, ByVal vActivate As Boolean, ByVal vTagIfUntagged As Boolean, Optional vMRUNames As Object = Nothing, Optional vActivateBestGuess As Boolean = False) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.LocateSourceGroupA(vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vReadOnly, vActivate, vTagIfUntagged, vMRUNames, vActivateBestGuess))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3288, "LocateSourceGroupA")
    End Try
  End Function

  ''' <summary>
  ''' Thirteen arguments are forwarded. This adds vTryBestGuessIfLandmarkNA before
  ''' vActivateBestGuess, and those two optional Booleans must stay in that order.
  ''' </summary>
  Public Overrides Function LocateSourceChartA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vSheetLevelAddr As String, ByVal vReadOnly As Boolean, ByVal vActivate As Boolean, ByVal vTagIfUntagged As Boolean, Optional vMRUNames As Object = Nothing, Optional vTryBestGuessIfLandmarkNA As Boolean = False, Optional vActivateBestGuess As Boolean = False) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.LocateSourceChartA(vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vReadOnly, vActivate, vTagIfUntagged, vMRUNames, vTryBestGuessIfLandmarkNA, vActivateBestGuess))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3308, "LocateSourceChartA")
    End Try
  End Function

  ''' <summary>
  ''' This variant takes no vFileID and no optional arguments, forwarding nine values straight
  ''' through.
  ''' </summary>
  Public Overrides Function LocateSourceChart(ByVal vFileName As String, ByVal vPath As String, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vSheetLevelAddr As String, ByVal vReadOnly As Boolean, ByVal vActivate As Boolean, ByVal vTagIfUntagged As Boolean) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.LocateSourceChart(vFileName, vPath, vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vReadOnly, vActivate, vTagIfUntagged))
    Catch ex As Exception
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3323, "LocateSourceChart")
    End Try
  End Function

  ''' <summary>
  ''' Fourteen arguments are forwarded. Here vActivate is an Integer rather than the Boolean used by
  ''' the other Locate overrides, and it passes to the base without conversion.
  ''' </summary>
  Public Overrides Function LocateSourceRangeA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vAddrActual As String, ByVal vAddrAdjusted As String, ByVal vReadOnly As Boolean, ByVal vActivate As Integer, ByVal vTagIfUntagged As Boolean, Optional vMRUNames As Object = Nothing, Optional vTryBestGuessIfLandmarkNA As Boolean = False, Optional vActivateBestGuess As Boolean = False) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() MyBase.LocateSourceRangeA(vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vAddrActual, vAddrAdjusted, vReadOnly, vActivate, vTagIfUntagged, vMRUNames, vTryBestGuessIfLandmarkNA, vActivateBestGuess))
    Catch ex As Exception
      ' As with every function in this class, a caught exception leaves the result as Nothing, so
      ' callers must treat Nothing as a possible failure.
      Logger.LogError(ex.Message, Nothing, "t:\source\ralromex\Common\RensaLor_NET\Dispatcher.vb", 3343, "LocateSourceRangeA")
    End Try
  End Function

#End Region '/Interface Methods

End Class
