' Runs each listed Dispatcher override by wrapping the matching MyBase call in a lambda and
' handing it to MainThreadExecutor.SyncExecuteOnNewStaThread. The real work stays in
' DispatcherBase, and this partial only changes how that work is dispatched. Every method has the
' same shape: build the lambda, pass it to the executor, and catch any exception that reaches the
' Try, logging only its message through Logger.LogError. No exception leaves these overrides, so
' the caller's only signs of a failure are the log entry and, for the two functions, a default
' result. Arguments are captured by the lambdas and forwarded unchanged, and no state is kept here
' between calls.
Imports EvtaTra.Utilities

Partial Public Class Dispatcher
    Inherits DispatcherBase

    ''' <summary>
    ''' The result is the integer the base count produces once the executor has run it. The Catch
    ''' has no Return and the implicit function result is never assigned, so a caught exception
    ''' makes this return 0. That is the same value as a real count of zero.
    ''' </summary>
    Public Overrides Function FmlaPieceCount(ByVal vFormula As String, ByVal vFmlaPiece As String) As Integer
        Try
            ' The generic Of Integer overload hands back the lambda's return value. That is how
            ' the count computed inside the delegate becomes this function's result.
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Integer)(
                Function()
                    Return MyBase.FmlaPieceCount(vFormula, vFmlaPiece)
                End Function)
        Catch ex As Exception
            ' Only ex.Message is recorded, not the exception type or stack trace. Execution then
            ' falls through to End Function, where the default Integer value is returned.
            Logger.LogError(ex.Message)
        End Try
    End Function

#Region "Preferences and Management"

    ''' <summary>
    ''' Sub overrides use the non-generic executor overload. It takes a Sub lambda and has no result
    ''' to pass back, so success and a logged failure look the same to the caller.
    ''' </summary>
    Public Overrides Sub UnlinkSelectedCells()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.UnlinkSelectedCells()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Like the other management commands, this forwards with no arguments. Any rules about which
    ''' metadata is removed live entirely in the base member.
    ''' </summary>
    Public Overrides Sub CleanUpLinkingMetaData()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.CleanUpLinkingMetaData()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ShowLinkedItems()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.ShowLinkedItems()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub
    Public Overrides Sub ShowXLinkViewSource()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
               Sub()
                   MyBase.ShowXLinkViewSource()
               End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub
    Public Overrides Sub EditXLinkViewSource()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
               Sub()
                   MyBase.EditXLinkViewSource()
               End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The lambda captures vPosition and vLinkedPartIdx and passes them to the base method in the
    ''' same order. No range check happens here, so any validation of these indices is left to
    ''' DispatcherBase.XLinkEditSource.
    ''' </summary>
    Public Overrides Sub XLinkEditSource(ByVal vPosition As Integer, ByVal vLinkedPartIdx As Integer)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
               Sub()
                   MyBase.XLinkEditSource(vPosition, vLinkedPartIdx)
               End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub
    Public Overrides Sub ShowLinkedItemsWorkBook()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.ShowLinkedItemsWorkBook()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

#End Region

#Region " Toolbar Copy Paste and Fill "

    ''' <summary>
    ''' The three Coi commands and the three plain cut, copy and paste commands below each make
    ''' their own executor call. A cut followed later by a paste is two independent dispatches, with
    ''' nothing in this file linking them.
    ''' </summary>
    Public Overrides Sub DMCutFromCoi()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMCutFromCoi()
                 End Sub)

        Catch ex As Exception
            ' A failure is logged and swallowed. A toolbar cut that throws therefore gives its
            ' caller no exception to react to.
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMCopyFromCoi()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMCopyFromCoi()
                 End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMPasteFromCoi()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMPasteFromCoi()
                 End Sub)

        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMCut()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.DMCut()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMCopy()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMCopy()
                 End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMCopyPicture()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMCopyPicture()
                 End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMPaste()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMPaste()
                 End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moving a sheet uses the same no-argument dispatch. Whatever selection or prompt the base
    ''' member relies on, this override supplies none of it.
    ''' </summary>
    Public Overrides Sub DMMoveSheet()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMMoveSheet()
                 End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMInsertCopiedCells()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMInsertCopiedCells()
                 End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The four fill directions share one pattern. A new direction added to the base must be
    ''' overridden with this same wrapper to be dispatched through the executor like these are.
    ''' </summary>
    Public Overrides Sub DMFillUp()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMFillUp()
                 End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMFillDown()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMFillDown()
                 End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMFillLeft()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMFillLeft()
                 End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMFillRight()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                 Sub()
                     MyBase.DMFillRight()
                 End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub
#End Region

#Region "Toolbar XLink"

    ''' <summary>
    ''' The XLink toolbar commands in this region all follow the wrapper pattern. Only RunXLinkMacro
    ''' passes an argument through.
    ''' </summary>
    Public Overrides Sub XLinkOptions()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
               Sub()
                   MyBase.XLinkOptions()
               End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub CreateFormulaWithExternalLink()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
               Sub()
                   MyBase.CreateFormulaWithExternalLink()
               End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub LaunchSourceDocumentManager()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
               Sub()
                   MyBase.LaunchSourceDocumentManager()
               End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ShowXLinkHelp()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
               Sub()
                   MyBase.ShowXLinkHelp()
               End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' vIndex is typed Object and forwarded as is. Any conversion or validation of the index
    ''' happens in the base method, not here.
    ''' </summary>
    Public Overrides Sub RunXLinkMacro(ByVal vIndex As Object)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
               Sub()
                   MyBase.RunXLinkMacro(vIndex)
               End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The function name is assigned Nothing first, which sets the value returned when the executor
    ''' throws. For example, if the base call fails, the Catch logs the message and End Function
    ''' returns Nothing. The successful path instead leaves through the Return inside the Try.
    ''' </summary>
    Public Overrides Function NewFontProperties(ByVal vFormName As String, ByVal vRegString As String, Optional ByVal vDefBold As Boolean = False, Optional ByVal vDefItalic As Boolean = False) As Object
        NewFontProperties = Nothing
        Try
            ' All four parameters, including the Optional bold and italic flags as resolved for
            ' this call, are captured by the lambda. They are passed to the base method
            ' positionally.
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Of Object)(
              Function()
                  Return MyBase.NewFontProperties(vFormName, vRegString, vDefBold, vDefItalic)
              End Function)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Function

#Region "ToolPack (Lucid) toolbar buttons"

    ''' <summary>
    ''' The toggle goes through the executor exactly once per call. If it throws, the failure is
    ''' logged and the caller cannot tell from this method whether the toolbar changed.
    ''' </summary>
    Public Overrides Sub ToggleToolPackToolbar()
        Try
              MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.ToggleToolPackToolbar()
                End Sub
             )
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ShowToolPackOptions()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.ShowToolPackOptions()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ShowToolPackHelp()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.ShowToolPackHelp()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This mirrors RunXLinkMacro: the Object index passes through the lambda untouched, and
    ''' interpreting it is left to DispatcherBase.RunToolPackMacro.
    ''' </summary>
    Public Overrides Sub RunToolPackMacro(ByVal vIndex As Object)
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
               Sub()
                   MyBase.RunToolPackMacro(vIndex)
               End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The driver, lookup-table, sum and CAGR commands from here to the end take no arguments. Each
    ''' lambda therefore captures nothing, and the overrides differ only in the base member they
    ''' target.
    ''' </summary>
    Public Overrides Sub AddGrowthDriver()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.AddGrowthDriver()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub AddRatioDriver()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.AddRatioDriver()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub AddPriceVolumeDriver()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.AddPriceVolumeDriver()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub AddMarketShareDriver()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.AddMarketShareDriver()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub AddMultipleDriver()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.AddMultipleDriver()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Like the driver commands, adding a lookup table is a single dispatched base call. Every rule
    ''' about where it is placed lives in the base member.
    ''' </summary>
    Public Overrides Sub AddLookupTable()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.AddLookupTable()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' SummarizeSumParts and SumContribution are independent dispatches. This file imposes no order
    ''' between them or between them and the driver commands.
    ''' </summary>
    Public Overrides Sub SummarizeSumParts()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.SummarizeSumParts()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SumContribution()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.SumContribution()
                End Sub)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A new command added to DispatcherBase is only dispatched through the executor if it gets an
    ''' override in this same shape. Otherwise calls on a Dispatcher go straight to the base
    ''' implementation.
    ''' </summary>
    Public Overrides Sub InsertCAGR()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(
                Sub()
                    MyBase.InsertCAGR()
                End Sub)
        Catch ex As Exception
            ' The log entry is the only record of a failed insert, since the Sub has no result and
            ' rethrows nothing.
            Logger.LogError(ex.Message)
        End Try
    End Sub
End Class
