' Overrides a large set of parameterless spreadsheet, window and table actions from
' DispatcherBase. Each base implementation is run by wrapping it in a lambda and passing that
' lambda to MainThreadExecutor.SyncExecuteOnNewStaThread. Every override has the same shape: the
' MyBase call inside the lambda, the executor call inside a Try, and a Catch that logs the
' exception message through Logger.LogError and returns. No state is shared between the overrides,
' and none needs another to run first. Each call is guarded on its own, so one action failing does
' not stop a later one from being dispatched.
Imports System
Imports DMUtilitiesBaseCS
Imports EvtaTra
Imports EvtaTra.Utilities
Imports DMVBBase.DMVBUtils

Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports BelreVo.Interop.CoiDirector
Imports System.Windows.Forms

Partial Public Class Dispatcher
    Inherits DispatcherBase

#Region "Actions"
    ''' <summary>
    ''' The lambda must call MyBase.MaxWindowSize rather than MaxWindowSize. MyBase binds to the
    ''' DispatcherBase implementation without virtual dispatch. An unqualified call would reach this
    ''' override again and recurse through the executor without end. The same holds for every
    ''' override in this region.
    ''' </summary>
    Public Overrides Sub MaxWindowSize()
        ' The Try covers the executor call itself. An exception thrown while dispatching lands in
        ' the Catch below, and so does any exception the executor passes back from the lambda.
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             ' VB allows MyBase inside a lambda. The lambda
                                                             ' captures Me, so the base member runs against this
                                                             ' same Dispatcher instance whichever thread the
                                                             ' executor runs it on.
                                                             MyBase.MaxWindowSize()
                                                         End Sub)

        Catch ex As Exception
            ' Only ex.Message is logged; the stack trace, exception type and any inner exception
            ' are dropped. The exception is not rethrown, so the caller returns normally and
            ' cannot tell success from failure. Any change the base made before failing stays in
            ' place, since nothing here undoes it.
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' No argument is passed to the base. Which workbook and sheet are affected therefore depends
    ''' on state the base reads when the lambda runs, not on anything supplied by this call.
    ''' </summary>
    Public Overrides Sub FirstWorksheet()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.FirstWorksheet()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors FirstWorksheet. Keeping the pair in separate overrides gives each its own Catch, so
    ''' a failure in one leaves the other callable.
    ''' </summary>
    Public Overrides Sub LastWorksheet()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.LastWorksheet()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Paired with AutoColorSelection further down. Both are dispatched identically, so any
    ''' difference in scope between them lies wholly in the base members.
    ''' </summary>
    Public Overrides Sub AutoColorWorkbook()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.AutoColorWorkbook()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ShiftDecimalLeft and ShiftDecimalRight are separate dispatches. Calling both in turn
    ''' produces two independent executor calls, each with its own Catch and its own log line on
    ''' failure.
    ''' </summary>
    Public Overrides Sub ShiftDecimalLeft()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ShiftDecimalLeft()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ShiftDecimalRight()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ShiftDecimalRight()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub WrapText()
        Try

            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.WrapText()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyRightIndentToggle()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyRightIndentToggle()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub Gridlines()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.Gridlines()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' WindowToggle and the window placement overrides that follow are independent wrappers. None
    ''' of them reads or records the window's current state here, so any toggling or placement logic
    ''' belongs to the base.
    ''' </summary>
    Public Overrides Sub WindowToggle()
        Try

            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.WindowToggle()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Calling WindowMaximize repeatedly dispatches the base member again each time. This wrapper
    ''' keeps no flag to skip a second call.
    ''' </summary>
    Public Overrides Sub WindowMaximize()
        Try

            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.WindowMaximize()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub WindowTopHalf()
        Try

            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.WindowTopHalf()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub WindowBottomHalf()
        Try

            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.WindowBottomHalf()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A failure in one half-screen placement is logged and swallowed here without affecting the
    ''' next placement request.
    ''' </summary>
    Public Overrides Sub WindowLeftHalf()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.WindowLeftHalf()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub WindowRightHalf()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.WindowRightHalf()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub WindowCenter()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.WindowCenter()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The clean-up actions share the same message-only Catch. A failure part way through a
    ''' clean-up is reported as a single error message, with no indication of how much was already
    ''' processed.
    ''' </summary>
    Public Overrides Sub CleanUpNumberFormats()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.CleanUpNumberFormats()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub CleanUpNames()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.CleanUpNames()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub AutoColorSelection()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.AutoColorSelection()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The override returns once the executor call returns. It reads no result from the base, so
    ''' anything the base gathers stays there and never reaches this caller.
    ''' </summary>
    Public Overrides Sub TableFormattingWizard()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.TableFormattingWizard()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub QuickVersionUp()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.QuickVersionUp()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' QuickDivide and QuickMultiply take no parameters, like every member here. Any operand the
    ''' base uses does not come from this dispatcher.
    ''' </summary>
    Public Overrides Sub QuickDivide()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.QuickDivide()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub QuickMultiply()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.QuickMultiply()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The five numbered table style toggles are separate overrides of separate base members, and
    ''' so are the row and column toggles after them. The number only picks which base member runs.
    ''' Another variant needs a new override built the same way.
    ''' </summary>
    Public Overrides Sub ApplyMyTableStyleToggle1()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyMyTableStyleToggle1()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyTableStyleToggle2()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyMyTableStyleToggle2()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyTableStyleToggle3()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyMyTableStyleToggle3()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyTableStyleToggle4()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyMyTableStyleToggle4()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyMyTableStyleToggle5()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyMyTableStyleToggle5()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyRowStyleToggle1()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyRowStyleToggle1()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ApplyColumnStyleToggle1()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ApplyColumnStyleToggle1()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' IncreaseTableSize and DecreaseTableSize are not combined into one method with a direction.
    ''' Each forwards to its own base member with no argument.
    ''' </summary>
    Public Overrides Sub IncreaseTableSize()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.IncreaseTableSize()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DecreaseTableSize()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.DecreaseTableSize()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ToggleCase()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ToggleCase()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub MergeAndRotate()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.MergeAndRotate()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ResetUsedRange and ResetUsedRanges are distinct base members, so each needs its own
    ''' override. Changing one wrapper leaves the other untouched.
    ''' </summary>
    Public Overrides Sub ResetUsedRange()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ResetUsedRange()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Logged with the same message-only Catch as ResetUsedRange. Unless the exception message says
    ''' which one failed, the log line alone does not tell the two apart.
    ''' </summary>
    Public Overrides Sub ResetUsedRanges()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ResetUsedRanges()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try

    End Sub

    Public Overrides Sub AdjustRows()

        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.AdjustRows()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub AdjustColumns()

        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.AdjustColumns()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ToggleList keeps no toggle state in this class. Whatever it switches between is decided by
    ''' the base each time it is dispatched.
    ''' </summary>
    Public Overrides Sub ToggleList()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ToggleList()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The base finds whatever cell it returns to. This override passes no cell and keeps no record
    ''' of one.
    ''' </summary>
    Public Overrides Sub ReturnToAuditedCell()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.ReturnToAuditedCell()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The last override in the region. A DispatcherBase member that is not overridden here is not
    ''' routed through the executor by this class, so a new action that should be needs its own
    ''' override in this same form.
    ''' </summary>
    Public Overrides Sub CopyRowColInfo()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.CopyRowColInfo()
                                                         End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

#End Region 'Actions
End Class
