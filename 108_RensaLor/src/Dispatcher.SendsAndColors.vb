' Each override here routes a call to its base-class implementation through
' MainThreadExecutor.SyncExecuteOnNewStaThread, by wrapping the MyBase call in a lambda and
' handing that lambda to the executor. Every override uses the same Try/Catch: an exception that
' reaches it is logged by message only and is not rethrown. Functions return the executor's
' result, or their return type's default if an exception is caught. Overrides with ByRef
' parameters copy them into locals before the call and back afterwards, because a Visual Basic
' lambda cannot capture a ByRef parameter. Option Strict Off allows implicit narrowing, so each
' executor result converts to its function's declared return type without a cast.
Option Strict Off
Option Explicit On

Imports EvtaTra
Imports EvtaTra.Utilities
Imports BelreVo.Interop.CoiDirector
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports Presenter = TalnoNia.Presenter

Partial Public Class Dispatcher
    Inherits DispatcherBase
    Implements ICoiComponent, IDisposable

    ''' <summary>
    ''' As in every Sub override below, the base call only runs inside the lambda. If an exception
    ''' reaches this Try, it is logged without its type or stack trace and then swallowed, so the
    ''' caller cannot tell a failed call from a successful one.
    ''' </summary>
    Public Overrides Sub ApplyStandardFont()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplyStandardFont())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ConsolidateRowHeaders()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ConsolidateRowHeaders())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub


    Public Overrides Sub SendTableToWordAsPicture()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendTableToWordAsPicture())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try

    End Sub

    Public Overrides Sub SendCellToWordAsText()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendCellToWordAsText())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' If an exception is caught, execution falls through to End Function, so the caller gets
    ''' Nothing instead of an exception. A Nothing result therefore cannot be told apart from a base
    ''' implementation that itself returned Nothing.
    ''' </summary>
    Public Overrides Function TestImportChartAsPicture() As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.TestImportChartAsPicture())
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    Public Overrides Function TestImportTableAsPicture() As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.TestImportTableAsPicture())
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    Public Overrides Function TestImportTableAsPptTable() As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.TestImportTableAsPptTable())
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    Public Overrides Function TestImportCellAsText() As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.TestImportCellAsText())
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    Public Overrides Function TestImportGroupAsPicture() As Object
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.TestImportGroupAsPicture())
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    Public Overrides Sub SendXLRangeToWordAsXLS()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendXLRangeToWordAsXLS())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendXLRangeToWordAsXLC()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendXLRangeToWordAsXLC())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendXLRangeToWordAsMSGraph()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendXLRangeToWordAsMSGraph())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendChartToPPTAsPicture()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendChartToPPTAsPicture())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendGroupToPPTAsPicture()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendGroupToPPTAsPicture())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendXLRangeToPPTAsPicture()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendXLRangeToPPTAsPicture())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendCellToPPTAsText()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendCellToPPTAsText())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendXLRangeToPPTAsXLS()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendXLRangeToPPTAsXLS())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendXLRangeToPPTAsXLC()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendXLRangeToPPTAsXLC())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendXLRangeToPPTAsMSGraph()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendXLRangeToPPTAsMSGraph())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SmartFitToPPT()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SmartFitToPPT())
            Exit Sub
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' vFileName is ByVal, so the lambda captures it directly and needs no local copy.
    ''' </summary>
    Public Overrides Sub ReHideSrcFile(ByVal vFileName As String)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ReHideSrcFile(vFileName))
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub RetakeXLCGalleryPics()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.RetakeXLCGalleryPics())
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Both names are ByVal and are captured as they are. On a caught exception this String
    ''' function returns Nothing, not an empty string.
    ''' </summary>
    Public Overrides Function ChartSourceSheetName(ByVal vOpenWkbName As String, ByVal vChartSheetName As String) As String
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ChartSourceSheetName(vOpenWkbName, vChartSheetName))
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' When the caller leaves vColor out, the override's default of -1 is forwarded unchanged.
    ''' ApplyFillColor and ApplyTextColor below pass their colors the same way.
    ''' </summary>
    Public Overrides Sub ApplyBorderColor(Optional ByVal vColor As Integer = -1)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplyBorderColor(vColor))
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyFillColor(Optional ByVal vColor As Integer = -1)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplyFillColor(vColor))
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyTextColor(Optional ByVal vColor As Integer = -1)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplyTextColor(vColor))
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' All three optional arguments are forwarded as received. This includes a Nothing vPopup and
    ''' vWhichMenu 0, so any special handling of those values rests with the base implementation.
    ''' </summary>
    Public Overrides Sub PopulateDMColorMenu(Optional ByVal vWhichMenu As Integer = 0, Optional ByVal vPopup As CommandBarPopup = Nothing, Optional ByVal vClearExisting As Boolean = False)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.PopulateDMColorMenu(vWhichMenu, vPopup, vClearExisting))
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' On a caught exception this returns Nothing instead of a collection. Code that enumerates the
    ''' result without a Nothing check would then fail at the call site, not here.
    ''' </summary>
    Public Overrides Function DMXLinkExportLinkInfoFromWkb(ByVal vWkb As Excel.Workbook) As BelroRen.LinkItemPieceCollection
        Try
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.DMXLinkExportLinkInfoFromWkb(vWkb))
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seven parameters are ByVal and are captured directly. The four ByRef ones (rErrMsg,
    ''' rCellContents, rTransferOption, rChooseOperator) go through the locals below.
    ''' </summary>
    Public Overrides Function DMXLinkUpdateFromIE5(ByVal vSourceInfo As String, ByVal vIsInTableMode As Boolean, Optional ByVal vNewOperator As String = "", Optional ByVal vMoveDown As Boolean = True, Optional ByRef rErrMsg As String = "", Optional ByVal vReplaceContents As Boolean = False, Optional ByRef rCellContents As String = "", Optional ByVal visContext As Boolean = False, Optional ByRef rTransferOption As Integer = 0, Optional ByRef rChooseOperator As Boolean = False, Optional ByVal vStyleVar As Object = Nothing) As Boolean
        Try
            ' A ByRef parameter cannot be used inside a lambda, so each ByRef value is copied into
            ' a local that the lambda can capture. Because the base signature takes these
            ' arguments ByRef, any values the base call writes land in these captured locals.
            Dim errMsg As String = rErrMsg
            Dim cellContents As String = rCellContents
            Dim transferOption As Integer = rTransferOption
            Dim chooseOperator As Boolean = rChooseOperator
            Dim result As Boolean = MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.DMXLinkUpdateFromIE5(vSourceInfo, vIsInTableMode, vNewOperator, vMoveDown,
                                                                                                        errMsg, vReplaceContents, cellContents, visContext, transferOption, chooseOperator, vStyleVar))
            ' The copy-back runs only if the executor returns normally. Example: the caller passes
            ' rErrMsg = "" and rTransferOption = 0, and the base call throws after setting errMsg.
            ' The catch skips these four lines, so rErrMsg stays "" and rTransferOption stays 0,
            ' the function returns False, and the message appears only in the log.
            rErrMsg = errMsg
            rCellContents = cellContents
            rTransferOption = transferOption
            rChooseOperator = chooseOperator
            Return result
        Catch ex As Exception
            ' Reaching End Function from this Catch returns False, the Boolean default. The ByRef
            ' arguments keep whatever values the caller passed in.
            Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Only rErrMsg is ByRef here, so it is the only argument that needs the copy-in and copy-out
    ''' locals.
    ''' </summary>
    Public Overrides Function UpdateFromXLinkApp(ByVal vFormula As String, ByVal vLinkedPartsVar As Object, Optional ByVal vMoveDown As Boolean = True, Optional ByRef rErrMsg As String = "") As Boolean
        Try
            Dim errMsg As String = rErrMsg
            ' errMsg starts with the caller's rErrMsg, so the base call sees the incoming text and
            ' may replace it.
            Dim result As Boolean = MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.UpdateFromXLinkApp(vFormula, vLinkedPartsVar, vMoveDown, errMsg))
            ' This is skipped when the executor throws, leaving rErrMsg as the caller passed it,
            ' and the function then returns False.
            rErrMsg = errMsg
            Return result
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Like UpdateFromXLinkApp, but with two ByRef outputs, rErrMsg and rCellContents, which are
    ''' copied the same way.
    ''' </summary>
    Public Overrides Function UpdateFromXLinkApp2(ByVal vFormula As String, ByVal vLinkedPartsVar As Object, Optional ByVal vMoveDown As Boolean = True, Optional ByRef rErrMsg As String = "", Optional ByVal vReplaceContents As Boolean = False, Optional ByRef rCellContents As String = "") As Boolean
        Try
            Dim errMsg As String = rErrMsg
            Dim cellContents As String = rCellContents
            ' vReplaceContents is ByVal and is captured directly. errMsg and cellContents are
            ' passed in the positions the base signature gives to its ByRef parameters, so any
            ' changes the base call makes are kept in the locals.
            Dim result As Boolean = MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.UpdateFromXLinkApp2(vFormula, vLinkedPartsVar, vMoveDown, errMsg, vReplaceContents, cellContents))
            ' Both values are written back only after a normal return. On an exception neither is
            ' changed and the result is False.
            rErrMsg = errMsg
            rCellContents = cellContents
            Return result
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' vTable is typed Object and is passed to the base call as received. Only rErrMsg among the
    ''' parameters needs the local copy.
    ''' </summary>
    Public Overloads Overrides Function UpdateAreaFromDMTable2(ByVal vTable As Object, ByVal vIsInTableMode As Boolean, Optional ByRef rErrMsg As String = "", Optional ByVal vReplaceContents As Boolean = False, Optional ByVal vBatchMode As Boolean = False) As Boolean
        Try
            Dim errMsg As String = rErrMsg
            ' If the base call reports failure through errMsg without throwing, the copy-back
            ' below still delivers that text together with the base call's own Boolean result.
            Dim result As Boolean = MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.UpdateAreaFromDMTable2(vTable, vIsInTableMode, errMsg, vReplaceContents, vBatchMode))
            rErrMsg = errMsg
            Return result
        Catch ex As Exception
            ' A caught exception here also leaves rErrMsg unchanged and makes the function return
            ' False.
            Logger.LogError(ex.Message)
        End Try
    End Function
End Class
