' Every override here calls the DispatcherBase member with the same name, but it does not call it
' directly. It wraps that call in a lambda and passes the lambda to
' MainThreadExecutor.SyncExecuteOnNewStaThread. So control runs from the caller to the executor,
' then to the lambda, then to MyBase. The override returns once the executor call returns. Any
' exception that escapes the executor is caught in the override, cut down to its Message text and
' written with Logger.LogError, so no member here ever rethrows to its caller. These overrides
' declare no fields of their own, and arguments reach the base only by being captured in the
' lambda.
Imports BelreVo.Interop.CoiDirector
Imports EvtaTra.Utilities

Imports System.Runtime.CompilerServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core


Partial Public Class Dispatcher
    Inherits DispatcherBase
    Implements ICoiComponent, IDisposable

#Region "Paste"
    ''' <summary>
    ''' Adds no paste logic of its own. It only moves the base paste of row and column information
    ''' into the executor call and contains any failure.
    ''' </summary>
    Public Overrides Sub PasteRowColInfo()
        Try
            ' MyBase inside the lambda still binds to the DispatcherBase implementation and not to
            ' this override, so the call does not loop back into PasteRowColInfo. Writing Me here
            ' instead would make the override call itself again without end.
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.PasteRowColInfo()
                                                         End Sub)
        Catch ex As Exception
            ' Only the message text is logged, so the exception type, inner exception and stack
            ' trace are dropped. Execution then leaves the method normally, so the caller cannot
            ' tell a failed paste from a successful one.
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The copy half of the exact-formula pair. This override and PasteExactFormulas keep nothing
    ''' between calls. Whatever passes from the copy to the paste is held by DispatcherBase, not
    ''' here.
    ''' </summary>
    Public Overrides Sub CopyExactFormulas()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.CopyExactFormulas()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same shape as CopyExactFormulas. If the base paste throws, the caller sees a normal return
    ''' and the log entry is the only record of the failure.
    ''' </summary>
    Public Overrides Sub PasteExactFormulas()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.PasteExactFormulas()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A parameterless macro run that goes through the executor. The base method's return, or a
    ''' logged message if it throws, is the only outcome seen here.
    ''' </summary>
    Public Overrides Sub RunMacro()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.RunMacro()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' vIndex is typed Object and is passed to the base unchanged. It is not checked, converted or
    ''' range-tested at this level, so any value the caller supplies, Nothing included, reaches
    ''' MyBase.RunFastTrackMacro as is.
    ''' </summary>
    Public Overrides Sub RunFastTrackMacro(vIndex As [Object])
        Try
            ' The delegate takes no parameters, so vIndex reaches the base call only because the
            ' closure captures it. Adding a parameter to this override means capturing that value
            ' the same way.
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.RunFastTrackMacro(vIndex)
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The optional default -1 is boxed into the Object parameter. A call with no argument
    ''' therefore passes a boxed Integer -1 to the base, not Nothing. For example, RunCustomMacro()
    ''' forwards Integer -1, while RunCustomMacro("A") forwards the String "A".
    ''' </summary>
    Public Overrides Sub RunCustomMacro(Optional vIndex As [Object] = -1)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             ' The base call gets whichever value the parameter
                                                             ' holds, the default included. Any meaning attached
                                                             ' to -1 is decided by DispatcherBase.
                                                             MyBase.RunCustomMacro(vIndex)
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub
#End Region

#Region "Dynamic Menus"
    ''' <summary>
    ''' The only override in the dynamic-menu group. Its menu refresh gets the same executor routing
    ''' and catch-and-log handling as the paste and macro members.
    ''' </summary>
    Public Overrides Sub UpdateColorSettingsExcelDynamicMenu()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateColorSettingsExcelDynamicMenu()
                                                         End Sub)
        Catch ex As Exception
            ' A failed menu update is logged and not raised.
            Logger.LogError(ex.Message)
        End Try
    End Sub
#End Region

#Region "Style Toggles"
    ''' <summary>
    ''' First of the named style-toggle overrides. Each toggle override in this group repeats the
    ''' same three parts: a lambda calling MyBase, a call to the executor, and a catch that logs. A
    ''' new toggle added to the base needs all three to behave like its neighbours.
    ''' </summary>
    Public Overrides Sub UpdateGeneralStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateGeneralStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The currency toggle differs from the general one only in the base member it calls.
    ''' </summary>
    Public Overrides Sub UpdateCurrencyStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateCurrencyStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The percent toggle is wrapped in the same way.
    ''' </summary>
    Public Overrides Sub UpdatePercentStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdatePercentStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The multiple-style toggle is wrapped in the same way.
    ''' </summary>
    Public Overrides Sub UpdateMultipleStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMultipleStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The date toggle is wrapped in the same way.
    ''' </summary>
    Public Overrides Sub UpdateDateStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateDateStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The binary toggle is wrapped in the same way.
    ''' </summary>
    Public Overrides Sub UpdateBinaryStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateBinaryStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The underline toggle is wrapped in the same way.
    ''' </summary>
    Public Overrides Sub UpdateUnderlineStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateUnderlineStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The center toggle is separate from the horizontal alignment toggle below. Each forwards only
    ''' to its own base member.
    ''' </summary>
    Public Overrides Sub UpdateCenterStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateCenterStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The horizontal alignment toggle is wrapped in the same way.
    ''' </summary>
    Public Overrides Sub UpdateHAlignStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateHAlignStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The vertical alignment toggle is wrapped in the same way.
    ''' </summary>
    Public Overrides Sub UpdateVAlignStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateVAlignStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The border toggle is wrapped in the same way.
    ''' </summary>
    Public Overrides Sub UpdateBorderStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateBorderStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The cell color toggle sits among the style toggles, unlike the numbered color toggles, which
    ''' have their own group below.
    ''' </summary>
    Public Overrides Sub UpdateCellColorStyleTogglePopup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateCellColorStyleTogglePopup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The numbered style toggles 1 through 15 differ only in which base member they call, and the
    ''' numbers match one to one. For example, UpdateMyStyleToggle7Popup calls only
    ''' MyBase.UpdateMyStyleToggle7Popup.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle1Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle1Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 2.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle2Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle2Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 3.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle3Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle3Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 4.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle4Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle4Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 5.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle5Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle5Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 6.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle6Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle6Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 7.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle7Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle7Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 8.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle8Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle8Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 9.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle9Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle9Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 10.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle10Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle10Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 11.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle11Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle11Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 12.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle12Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle12Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 13.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle13Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle13Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered style toggle 14.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle14Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle14Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The last numbered style toggle. Adding a sixteenth in the base class leaves it called
    ''' directly, without this wrapping, until a matching override is written here.
    ''' </summary>
    Public Overrides Sub UpdateMyStyleToggle15Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyStyleToggle15Popup()
                                                         End Sub)
        Catch ex As Exception
            ' A failure in this or any other style toggle appears only as a logged message. The
            ' toggles around it still run, because each one catches its own exceptions.
            Logger.LogError(ex.Message)
        End Try
    End Sub

#End Region

#Region "Color Toggles"
    ''' <summary>
    ''' The color toggles are numbered 1 through 4 and follow the same one-to-one pattern as the
    ''' style toggles. Each calls only its own base member through the executor.
    ''' </summary>
    Public Overrides Sub UpdateMyColorToggle1Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             ' Here too MyBase inside the lambda binds to
                                                             ' DispatcherBase, so this override does not recurse.
                                                             MyBase.UpdateMyColorToggle1Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered color toggle 2.
    ''' </summary>
    Public Overrides Sub UpdateMyColorToggle2Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyColorToggle2Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Numbered color toggle 3.
    ''' </summary>
    Public Overrides Sub UpdateMyColorToggle3Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyColorToggle3Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The last wrapped member. Like every other member here, it returns normally even when the
    ''' base call throws, and the log entry is the only trace of the error.
    ''' </summary>
    Public Overrides Sub UpdateMyColorToggle4Popup()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub()
                                                             MyBase.UpdateMyColorToggle4Popup()
                                                         End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub
#End Region

End Class
