Imports BelreVo.Interop.CoiDirector
Imports EvtaTra.Utilities

Partial Public Class Dispatcher
    Inherits DispatcherBase
    Implements ICoiComponent, IDisposable

#Region "Command Handlers"
    ''' <summary>
    ''' Every command handler follows one pattern: the base implementation runs on a new STA thread
    ''' and any exception is logged, never rethrown. A failed command therefore returns normally,
    ''' and the caller cannot tell it from a success. New handlers should keep this shape so a
    ''' failure never reaches the caller.
    ''' </summary>
    Public Overrides Sub UpdateMyColorToggle5Popup()
        ' The Try encloses the executor call as a whole, so an exception raised by the executor
        ' itself, not only one from the base method, lands in the same Catch.
        Try
            ' The call goes through MyBase rather than Me so it reaches the base implementation
            ' instead of this override; with Me, each handler would call itself again.
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateMyColorToggle5Popup())
        Catch ex As System.Exception
            ' The exception ends here, and only its message text is written to the log.
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Left and right indent toggles are separate overrides, and each lambda names exactly one base
    ''' member. When copying a handler, change the override name and the lambda target together, or
    ''' the new command will run another command's base logic.
    ''' </summary>
    Public Overrides Sub UpdateLeftIndentTogglePopup()
        Try
            ' The lambda reaches the base member through MyBase on this same instance, so any
            ' instance state the base changes on the worker thread is the state that later
            ' commands on this Dispatcher see.
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateLeftIndentTogglePopup())
        Catch ex As System.Exception
            ' Only the message is read here. If the caught exception wraps another, its
            ' InnerException and the stack trace never reach the log.
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub UpdateRightIndentTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateRightIndentTogglePopup())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The row height and column width handlers differ only in the base member they forward to.
    ''' Neither passes a size, so what gets changed is decided entirely inside the base call.
    ''' </summary>
    Public Overrides Sub UpdateRowHeightTogglePopup()
        Try
            ' Each call gets a fresh thread, so thread-local values set during one command are not
            ' visible to the next, even to a repeat of the same command.
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateRowHeightTogglePopup())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub UpdateColumnWidthTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateColumnWidthTogglePopup())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The five numbered table style toggles map one to one by suffix, 1 to 1 through 5 to 5.
    ''' Renumbering one means changing the numeral in both the override name and the lambda.
    ''' </summary>
    Public Overrides Sub UpdateMyTableStyleToggle1Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateMyTableStyleToggle1Popup())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub UpdateMyTableStyleToggle2Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateMyTableStyleToggle2Popup())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub UpdateMyTableStyleToggle3Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateMyTableStyleToggle3Popup())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub UpdateMyTableStyleToggle4Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateMyTableStyleToggle4Popup())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub UpdateMyTableStyleToggle5Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateMyTableStyleToggle5Popup())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The every-other-row and every-other-column toggles are independent calls. Nothing at this
    ''' level orders them or stops both from running one after the other.
    ''' </summary>
    Public Overrides Sub UpdateEveryOtherRowTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateEveryOtherRowTogglePopup())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub UpdateEveryOtherColumnTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateEveryOtherColumnTogglePopup())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ShowLesson takes nothing and returns nothing, so on failure the log entry written in the
    ''' Catch is the only trace.
    ''' </summary>
    Public Overrides Sub ShowLesson()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ShowLesson())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Function CustomSmartCycleInfo() As Object
        ' The Of Object type argument makes the executor hand back the base result typed as Object
        ' with no cast, so whatever the base returns reaches the caller as is. A Nothing returned
        ' by the base itself looks the same as a failure.
        Try
            ' The base result can only come back to the caller through the lambda's return value,
            ' which is why this handler uses the generic Of Object overload.
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(Function() As Object
                                                                               ' This must be MyBase. Calling CustomSmartCycleInfo
                                                                               ' through Me would dispatch back into this override
                                                                               ' and recurse onto another new thread without end.
                                                                               Return MyBase.CustomSmartCycleInfo()
                                                                           End Function)
        Catch ex As System.Exception
            ' If the call throws, control falls off the end of this Function, so the caller gets
            ' Nothing instead of an exception. Callers must treat Nothing as "no info available",
            ' not as a valid result.
            Logger.LogError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' No range check is done here: vCustomSmartCycleNum and vStyleNum are passed through to the
    ''' base exactly as given.
    ''' </summary>
    Public Overrides Sub ApplySmartCycleStyle(ByVal vCustomSmartCycleNum As Integer, ByVal vStyleNum As Integer)
        Try
            ' Both arguments are ByVal Integers captured by the lambda, so the base call sees the
            ' values passed in, even though it runs on another thread.
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplySmartCycleStyle(vCustomSmartCycleNum, vStyleNum))
        Catch ex As System.Exception
            ' The log line carries only the message, not vCustomSmartCycleNum or vStyleNum, so the
            ' log alone does not show which pair of numbers the failed call received.
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ExportSheet and ExportByName below forward to distinct base members. Neither passes a sheet
    ''' or a name, so any target is chosen inside the base call.
    ''' </summary>
    Public Overrides Sub ExportSheet()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ExportSheet())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub FootnoteSuperscript()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.FootnoteSuperscript())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' NewWorkbook and NewWorkbookTemplate are separate commands. Neither handler calls the other,
    ''' so a change to one leaves the other's path untouched.
    ''' </summary>
    Public Overrides Sub NewWorkbook()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.NewWorkbook())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub EditStdTags()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.EditStdTags())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ExportByName()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ExportByName())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub NewWorkbookTemplate()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.NewWorkbookTemplate())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' AddToChartGallery, EditChartGallery and CleanUpChartGalleryNames each forward to their own
    ''' base member. They share no state at this level, so the order in which they run is up to the
    ''' caller.
    ''' </summary>
    Public Overrides Sub AddToChartGallery()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.AddToChartGallery())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub EditChartGallery()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.EditChartGallery())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' EditSettings runs its base member on a new STA thread like the others. Any settings it
    ''' changes live in whatever the base writes to, not in this class.
    ''' </summary>
    Public Overrides Sub EditSettings()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.EditSettings())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ShowPresLinkHelp()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ShowPresLinkHelp())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The four print-area exports form a grid: Sheet or Book, each with a plain and an Emb form.
    ''' Each override forwards to the base member with exactly its own name, so the four never share
    ''' a code path here.
    ''' </summary>
    Public Overrides Sub SheetPrintAreaToPPT()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SheetPrintAreaToPPT())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub BookPrintAreaToPPT()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.BookPrintAreaToPPT())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The Emb forms take no argument either. What sets them apart from SheetPrintAreaToPPT and
    ''' BookPrintAreaToPPT lies wholly in their base members.
    ''' </summary>
    Public Overrides Sub SheetPrintAreaToPPTEmb()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SheetPrintAreaToPPTEmb())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub BookPrintAreaToPPTEmb()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.BookPrintAreaToPPTEmb())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' QuickGrab and QuickGrabWord below are distinct overrides. Calling one never runs the other
    ''' through this class.
    ''' </summary>
    Public Overrides Sub QuickGrab()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.QuickGrab())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub CleanUpChartGalleryNames()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CleanUpChartGalleryNames())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendXLChartToWordAsPicture()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendXLChartToWordAsPicture())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub QuickGrabWord()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.QuickGrabWord())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' BuildWordTable and BuildTabbedTable add no lock of their own. Calls made from two caller
    ''' threads each get a separate worker thread, and nothing here serializes them.
    ''' </summary>
    Public Overrides Sub BuildWordTable()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.BuildWordTable())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub BuildTabbedTable()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.BuildTabbedTable())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' SendXLRangeToPPTAsPPTTable and SendToPPTAsWordTable forward to different base members even
    ''' though both names mention PPT. Handlers must be matched by full name, not by a shared
    ''' prefix.
    ''' </summary>
    Public Overrides Sub SendXLRangeToPPTAsPPTTable()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendXLRangeToPPTAsPPTTable())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SendToPPTAsWordTable()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SendToPPTAsWordTable())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' PickStandardChartType passes no chart type, so any choice of type is made inside the base
    ''' call.
    ''' </summary>
    Public Overrides Sub PickStandardChartType()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.PickStandardChartType())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ResizeChartToCurrentSpace and ResizeChartToWordPL below take no size arguments. The size
    ''' each one targets is settled within its base member.
    ''' </summary>
    Public Overrides Sub ResizeChartToCurrentSpace()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ResizeChartToCurrentSpace())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ResizeChartToWordPL is the last handler in this region and keeps the same Try, MyBase lambda
    ''' and message-only Catch as the rest.
    ''' </summary>
    Public Overrides Sub ResizeChartToWordPL()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ResizeChartToWordPL())
        Catch ex As System.Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

#End Region

End Class
