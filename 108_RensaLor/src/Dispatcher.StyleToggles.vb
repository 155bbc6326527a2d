' Forwards each view and style command to the base class's implementation of the same name,
' wrapped so that it runs through MainThreadExecutor.SyncExecuteOnNewStaThread. Every override has
' the same shape: a Try around one executor call, whose lambda calls the MyBase member, and a
' Catch that passes the exception message to Logger.LogError. None of the wrappers keeps state or
' takes arguments, so each command is one independent executor call. The pattern stops any
' exception that reaches the wrapper from going further up to the caller.
Imports EvtaTra.Utilities
Imports BelreVo.Interop.CoiDirector

Partial Public Class Dispatcher
    Inherits DispatcherBase
    Implements ICoiComponent
    Implements IDisposable

#Region " View Commands "

    ''' <summary>
    ''' Template for every override below. The lambda captures only Me, and the command returns no
    ''' value, so nothing has to be passed back from the executor call.
    ''' </summary>
    Public Overrides Sub NextBookmark()
        Try
            ' Exceptions thrown by the executor call reach the Catch, whether they come from the
            ' executor itself or surface from the base work. A failure inside the lambda that the
            ' executor does not rethrow never reaches this Catch.
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                ' MyBase is needed here. Writing Me.NextBookmark or a plain NextBookmark would
                ' dispatch back to this override, which would hand the call to the executor again
                ' and recurse without end.
                MyBase.NextBookmark()
            End Sub)
        Catch ex As Exception
            ' Only ex.Message is recorded, so the exception type and stack trace are lost. Nothing
            ' is rethrown, so a caller cannot tell a failed command from one that did nothing.
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors NextBookmark. Each press of Next or Prev is a separate executor call, and any
    ''' position between presses is held by the base class, not here.
    ''' </summary>
    Public Overrides Sub PrevBookmark()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.PrevBookmark()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This override adds no confirmation or extra logging around the base call. Any such behaviour
    ''' comes only from MyBase.ClearBookmarks.
    ''' </summary>
    Public Overrides Sub ClearBookmarks()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ClearBookmarks()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same wrapper shape as the bookmark commands. If the base call fails, the sheet order is
    ''' whatever the base left behind, because nothing here rolls it back.
    ''' </summary>
    Public Overrides Sub NextWorksheetLoop()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.NextWorksheetLoop()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub PrevWorksheetLoop()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.PrevWorksheetLoop()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Like every override here, this one swallows the failure after logging it. A caller that
    ''' needs to know whether the colouring succeeded cannot learn that from this method.
    ''' </summary>
    Public Overrides Sub AutoColorSheet()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.AutoColorSheet()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplySheetStyle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplySheetStyle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' GetDMPaintbrush and ApplyDMPaintbrush are wrapped as two separate executor calls. Whatever
    ''' Get captures must therefore persist in the base class between the two calls, since this
    ''' wrapper holds nothing.
    ''' </summary>
    Public Overrides Sub GetDMPaintbrush()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.GetDMPaintbrush()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' If GetDMPaintbrush failed earlier, that failure was only logged. This call still goes ahead
    ''' and relies on whatever state the base class has at that point.
    ''' </summary>
    Public Overrides Sub ApplyDMPaintbrush()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyDMPaintbrush()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The style-toggle overrides from here on differ only in which base member the lambda calls. A
    ''' new toggle should copy this shape exactly, because an override that calls MyBase directly
    ''' would bypass the executor.
    ''' </summary>
    Public Overrides Sub ApplyGeneralStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyGeneralStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyCurrencyStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyCurrencyStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyPercentStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyPercentStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMultipleStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMultipleStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the other toggles. The blank line before End Sub has no effect.
    ''' </summary>
    Public Overrides Sub ApplyDateStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyDateStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The Try covers only the executor call, so anything added after End Try would run even when
    ''' the toggle failed.
    ''' </summary>
    Public Overrides Sub ApplyBinaryStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyBinaryStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyUnderlineStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyUnderlineStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyCenterStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyCenterStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The horizontal and vertical alignment toggles are independent wrappers. Calling one does not
    ''' trigger the other here.
    ''' </summary>
    Public Overrides Sub ApplyHAlignStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyHAlignStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyVAlignStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyVAlignStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyBorderStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyBorderStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyCellColorStyleToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyCellColorStyleToggle()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The numbered style toggles run from 1 through 15. Each override must call the base member
    ''' with the same number, for example ApplyMyStyleToggle3 forwards to
    ''' MyBase.ApplyMyStyleToggle3. A mismatched number would silently run a different toggle, and
    ''' no error would be raised or logged.
    ''' </summary>
    Public Overrides Sub ApplyMyStyleToggle1()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle1()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle2()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle2()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle3()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle3()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle4()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle4()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle5()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle5()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle6()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle6()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle7()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle7()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle8()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle8()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle9()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle9()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' From 10 upward the numbers have two digits. The lambda must name ApplyMyStyleToggle10, not
    ''' ApplyMyStyleToggle1, or it would run toggle 1 instead.
    ''' </summary>
    Public Overrides Sub ApplyMyStyleToggle10()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle10()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle11()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle11()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle12()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle12()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle13()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle13()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyStyleToggle14()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle14()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ApplyMyStyleToggle15 is the last numbered style toggle in this region. Adding a sixteenth
    ''' requires a matching overridable member in DispatcherBase before an override can compile.
    ''' </summary>
    Public Overrides Sub ApplyMyStyleToggle15()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyStyleToggle15()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The colour toggles, numbered 1 through 4, follow the same numbering rule as the style
    ''' toggles. Each must forward to the base member with the same number.
    ''' </summary>
    Public Overrides Sub ApplyMyColorToggle1()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyColorToggle1()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyColorToggle2()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyColorToggle2()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyColorToggle3()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyColorToggle3()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ApplyMyColorToggle4 is the last wrapper in the region. Its errors are handled exactly as in
    ''' the others: the message is logged and the exception is not rethrown.
    ''' </summary>
    Public Overrides Sub ApplyMyColorToggle4()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                MyBase.ApplyMyColorToggle4()
            End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

#End Region

End Class
