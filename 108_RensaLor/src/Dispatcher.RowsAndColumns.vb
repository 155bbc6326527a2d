' Overrides the commands inherited from DispatcherBase so that each one passes its base
' implementation to MainThreadExecutor.SyncExecuteOnNewStaThread as a lambda instead of calling it
' inline. Every override has the same shape: the lambda calls the MyBase version, the executor
' call sits inside a Try, and any exception that comes back out of that call is caught and its
' message written through Logger.LogError. The wrappers hold no fields, so nothing carries over
' from one call to the next in this code, and all of the actual work stays in the base class.
Imports EvtaTra.Utilities
Imports BelreVo.Interop.CoiDirector

Partial Public Class Dispatcher
    Inherits DispatcherBase
    Implements ICoiComponent, IDisposable

#Region "EvtaTra wrappers"

    ''' <summary>
    ''' Each wrapper below returns normally even when the base work throws, because the Catch ends
    ''' the exception here instead of rethrowing it.
    ''' </summary>
    Public Overrides Sub ApplyMyColorToggle5()
        Try
            ' The lambda captures Me, so the base method still runs against this same Dispatcher
            ' instance wherever the executor chooses to invoke it.
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             ' MyBase binds non-virtually to the DispatcherBase
                                                             ' implementation, so the lambda never re-enters this
                                                             ' override. Writing Me.ApplyMyColorToggle5 here
                                                             ' would send the call back through the executor
                                                             ' again and again.
                                                             MyBase.ApplyMyColorToggle5()
                                                         End Sub)
        Catch ex As Exception
            ' Only the message text is logged. The exception type and stack trace are not passed
            ' on, and the caller cannot tell from this method that anything went wrong.
            Logger.LogError(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' IncreaseDecimal and DecreaseDecimal mirror each other. Neither checks a limit before
    ''' delegating, so the allowed range of decimal places is whatever the base implementation
    ''' permits.
    ''' </summary>
    Public Overrides Sub IncreaseDecimal()

        ' This Catch only sees an exception from the base call if SyncExecuteOnNewStaThread lets
        ' it propagate. Anything the executor handles internally never reaches this point.
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.IncreaseDecimal()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Calling this straight after IncreaseDecimal produces two separate executor calls, and
    ''' nothing here pairs them or undoes one with the other.
    ''' </summary>
    Public Overrides Sub DecreaseDecimal()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.DecreaseDecimal()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Font size steps take the same executor path as the decimal commands. No bounds are checked
    ''' in this wrapper, so repeated calls depend entirely on the base implementation for any cap.
    ''' </summary>
    Public Overrides Sub IncreaseFontSize()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.IncreaseFontSize()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This is the mirror of IncreaseFontSize. Alternating the two passes each request through
    ''' independently, with nothing cached between calls.
    ''' </summary>
    Public Overrides Sub DecreaseFontSize()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.DecreaseFontSize()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The Catch handles only exceptions that escape the executor call. Whatever the check itself
    ''' finds is left to the base method, and a thrown failure looks the same to the caller as a
    ''' clean run.
    ''' </summary>
    Public Overrides Sub CheckForErrors()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.CheckForErrors()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This follows the same delegation shape as the other commands. Any argument-free state that
    ''' the base method reads is taken from this instance at the moment the lambda runs.
    ''' </summary>
    Public Overrides Sub LeaderDots()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.LeaderDots()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' There is no return value to pass back. The base method's effect is visible only through
    ''' whatever it changes, and an exception is reduced to a log line.
    ''' </summary>
    Public Overrides Sub SumBar()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.SumBar()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A toggle called twice goes through the executor twice. Whether the second call restores the
    ''' first state is decided by the base method, since this wrapper remembers nothing.
    ''' </summary>
    Public Overrides Sub ToggleSign()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ToggleSign()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This is a toggle like ToggleSign. The wrapper neither reads nor flips any flag itself, so
    ''' the on and off state lives outside this code.
    ''' </summary>
    Public Overrides Sub ApplyIndentToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyIndentToggle()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The row height and column width toggles below are independent wrappers. Invoking one has no
    ''' effect on the other at this level.
    ''' </summary>
    Public Overrides Sub ApplyRowHeightToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyRowHeightToggle()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyColWidthToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyColWidthToggle()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The automatic sizing commands delegate just like the manual toggles. If the base sizing
    ''' throws part way through, the exception is logged and the command still returns normally.
    ''' </summary>
    Public Overrides Sub AutoRowHeight()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.AutoRowHeight()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub AutoColumnWidth()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.AutoColumnWidth()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The insert and delete wrappers add no checks on selection or position before delegating. An
    ''' empty or invalid target is left for the base method to handle or throw on.
    ''' </summary>
    Public Overrides Sub InsertRow()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.InsertRow()
                                                         End Sub)
        Catch ex As Exception

            ' A failed structural change is only logged. A caller that chains another insert or
            ' delete after this one will go ahead without knowing the first attempt failed.
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub InsertColumn()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.InsertColumn()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The delete commands follow the same rule as the inserts: any exception is absorbed here, so
    ''' sequencing several deletes gives no early stop on error.
    ''' </summary>
    Public Overrides Sub DeleteRow()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.DeleteRow()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DeleteColumn()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.DeleteColumn()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The grouping commands come in row and column pairs. Each delegates separately, and nothing
    ''' in this code keeps group and ungroup calls balanced.
    ''' </summary>
    Public Overrides Sub RowGroup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.RowGroup()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ColumnGroup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ColumnGroup()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Ungrouping where no group exists is not guarded here. The outcome, whether nothing happens
    ''' or an exception is logged, comes from the base implementation.
    ''' </summary>
    Public Overrides Sub RowUngroup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.RowUngroup()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ColumnUngroup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ColumnUngroup()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Expanding and collapsing outline levels pass straight through. The number of levels affected
    ''' is chosen by the base method, because no level argument is taken here.
    ''' </summary>
    Public Overrides Sub ExpandRowLevels()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ExpandRowLevels()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ExpandColumnLevels()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ExpandColumnLevels()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Collapse mirrors Expand. Calling both in sequence yields two independent executor calls with
    ''' no ordering guarantee beyond the order they are made.
    ''' </summary>
    Public Overrides Sub CollapseRowLevels()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.CollapseRowLevels()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub CollapseColumnLevels()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.CollapseColumnLevels()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The hide and unhide wrappers keep no record of what they hid, so an Unhide call relies on
    ''' the base method to decide which rows or columns to reveal.
    ''' </summary>
    Public Overrides Sub RowHide()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.RowHide()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub


    Public Overrides Sub ColumnHide()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ColumnHide()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub RowUnhide()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.RowUnhide()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ColumnUnhide()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ColumnUnhide()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' SmartHide is delegated like the plain hide commands. Whatever rule it uses to pick targets
    ''' belongs to the base class.
    ''' </summary>
    Public Overrides Sub SmartHide()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.SmartHide()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Even though the name refers to several sheets, the wrapper makes one executor call. Any
    ''' looping over sheets happens inside the base method.
    ''' </summary>
    Public Overrides Sub AutoResizeCommentsOnSelectedSheets()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.AutoResizeCommentsOnSelectedSheets()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each border edge is a separate command with its own executor call. Applying top, bottom,
    ''' left and right in turn therefore means four calls, each with its own Try.
    ''' </summary>
    Public Overrides Sub BorderTop()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.BorderTop()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub BorderBottom()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.BorderBottom()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub BorderLeft()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.BorderLeft()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub BorderRight()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.BorderRight()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The two outline variants differ only in which base method they reach. Both use the same
    ''' wrapper shape.
    ''' </summary>
    Public Overrides Sub BorderOutline()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.BorderOutline()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub BorderOutlineLight()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.BorderOutlineLight()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removing borders is delegated like applying them. An exception here leaves whatever border
    ''' state the base method reached before it threw.
    ''' </summary>
    Public Overrides Sub BorderNone()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.BorderNone()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' IncreaseZoom and DecreaseZoom take no step size. The amount of change and any bounds are
    ''' applied by the base implementation.
    ''' </summary>
    Public Overrides Sub IncreaseZoom()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.IncreaseZoom()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DecreaseZoom()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.DecreaseZoom()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This is the last of the wrapped commands and uses the same delegation and logging shape as
    ''' every other method in this region.
    ''' </summary>
    Public Overrides Sub TrainingWindowSize()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.TrainingWindowSize()
                                                         End Sub)
        Catch ex As Exception

            Logger.LogError(ex.Message)
        End Try
    End Sub


#End Region

End Class
