' Gives the partial Dispatcher class private wrappers that pass each call unchanged to a
' DispatcherBase method. It also keeps shared timing state for the first operation. StartNew
' creates the stopwatch. StopTimer and StartTimer pause and resume it. LogInitTime records elapsed
' seconds and the first codes it is given. EndAndWriteToUsageLog reports that record once, after
' which the pause, resume and record calls do nothing.
Imports DMVBLibB_NET.DeferredUpdateUtility
Imports DMVBLibB_NET
Imports EvtaTra.Utilities

''' <summary>
''' Dispatcher class for Excel.
''' This class uses inheritance from DispatcherBase.
''' </summary>
Partial Public Class Dispatcher
    Inherits DispatcherBase

    Private Function UpdateAreaFromTable(vTable As Object, vIsInTableMode As [Boolean], Optional ByRef rErrMsg As [String] = "", Optional vReplaceContents As [Boolean] = False, Optional vBatchMode As [Boolean] = False) As Boolean
        Return MyBase.UpdateAreaFromDMTable2(vTable, vIsInTableMode, rErrMsg, vReplaceContents, vBatchMode)
    End Function
    Private Function CountFormulaPieces(vFormula As String, vFmlaPiece As String) As Integer
        Return MyBase.FmlaPieceCount(vFormula, vFmlaPiece)
    End Function
    Private Sub EditXLinkSource(vPosition As Integer, vLinkedPartIdx As Integer)
        MyBase.XLinkEditSource(vPosition, vLinkedPartIdx)
    End Sub

    Private Sub InvokeXLinkMacro(vIndex As Object)
        MyBase.RunXLinkMacro(vIndex)
    End Sub
    Private Function CreateFontProperties(vFormName As String, vRegString As String, Optional vDefBold As Boolean = False, Optional vDefItalic As Boolean = False) As Object
        Return MyBase.NewFontProperties(vFormName, vRegString, vDefBold, vDefItalic)
    End Function
    Private Sub InvokeToolPackMacro(vIndex As Object)
        MyBase.RunToolPackMacro(vIndex)
    End Sub
    Private Function AreCellsAvailable(vNumberOfCellsToCheck As Int16, vVertical As Boolean, ByRef rErrorMessage As Object) As Boolean
        Return MyBase.CheckIfCellsAreAvailable(vNumberOfCellsToCheck, vVertical, rErrorMessage)
    End Function
    Private Function FindAppWindows(vTitleText As String) As Object
        Return MyBase.AppWnds(vTitleText)
    End Function
    Private Function ReadWindowCaption(hwnd As Integer) As String
        Return MyBase.GetWindowCaption(hwnd)
    End Function

End Class

''' <summary>
''' Collection of static methods that log time for the very first operation invoked across all sessions of RensaLor for which there was not enough time to generate a compiled
''' version of RensaLor.
''' </summary>
''' <remarks></remarks>
Public Class FirstOperationInitTime
    ''' <summary>
    ''' Cleared only by EndAndWriteToUsageLog; once False, the timing methods leave the stopwatch
    ''' and stored values alone and no further report is written.
    ''' </summary>
    Private Shared IsFirstOperation As Boolean = True


    Private Const NoProduct As String = "NoProduct"

    ''' <summary>
    ''' Assigned only by StartNew, so StartNew must run before any other timing method uses it.
    ''' </summary>
    Private Shared timer As Stopwatch
    Private Shared elapsedSeconds As Double
    Private Shared productCodeName As String
    Private Shared actionId As String

    Public Shared AppName As String
    Public Shared AppVersion As String

    Public Shared Sub StartNew()
        timer = Stopwatch.StartNew()
    End Sub

    Public Shared Sub StopTimer()
        If IsFirstOperation Then timer.Stop()
    End Sub

    Public Shared Sub StartTimer()
        If IsFirstOperation Then timer.Start()
    End Sub

    Public Shared Sub LogInitTime(Optional vProductCode As String = Nothing, Optional vActionId As String = Nothing)
        If IsFirstOperation Then
            ' Only the first non-empty code is kept, so codes A then B leave A.
            If vProductCode IsNot Nothing AndAlso String.IsNullOrEmpty(productCodeName) Then
                productCodeName = vProductCode
            End If
            If vActionId IsNot Nothing AndAlso String.IsNullOrEmpty(actionId) Then
                actionId = vActionId
            End If
            ' Integer milliseconds divided with / give a Double, e.g. 2500 gives 2.5; each call
            ' replaces the previous value.
            elapsedSeconds = timer.ElapsedMilliseconds / 1000
        End If
    End Sub

    Public Shared Sub EndAndWriteToUsageLog()
        Try
            If Not IsFirstOperation Then
                Return
            End If

            ' Cleared before the stop and the logging, so an exception below still prevents a
            ' second report.
            IsFirstOperation = False
            timer.Stop()
            If String.IsNullOrEmpty(productCodeName) Then
                productCodeName = NoProduct
            End If
            ' Reports the last LogInitTime value, not the current stopwatch reading; if
            ' LogInitTime never ran, elapsedSeconds is still 0.
            Logger.LogTiming("RalroMexExcelFirstOperation." & productCodeName, elapsedSeconds, AppName, AppVersion, actionId)
        Catch ex As Exception
            ' Exceptions are logged here rather than passed to the caller.
            Logger.LogError(ex, , , "EndAndWriteToUsageLog")
        End Try
    End Sub

End Class
