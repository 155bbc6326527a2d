' Runs late-bound calls on a COM add-in object on a separate worker thread, while the calling
' thread keeps processing messages. Each public wrapper wraps its call in a lambda and passes it
' to DoExternalCall. DoExternalCall queues DoOnMta on the current dispatcher and then pumps a
' nested DispatcherFrame. DoOnMta starts a thread that runs the lambda, stores its value in the
' shared ParamObject and ends that frame, and DoExternalCall then returns the stored value.
' Subclasses only supply Target, and each wrapper converts the Object result to its declared type.
Imports EvtaTra

Partial Public MustInherit Class ExternalCalls

    ''' <summary>
    ''' Declared as Object so every call on it is late-bound and resolved at run time against the
    ''' Word or PowerPoint add-in's global object (LanteRen's iGlobal, PresLink PPT's iGlobalExternal).
    ''' </summary>
    Protected MustOverride ReadOnly Property Target As Object

    Public Function ImportXLRangeAsMSGraph(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        ' Target is read inside the lambda, so the COM object is created on the worker thread. A
        ' failed call returns Nothing, which converts to 0 here and in the other Integer wrappers.
        Return DoExternalCall(Function() Target.ImportXLRangeAsMSGraph(vFromXL, vNameToUse, vOKToReplaceSel))
    End Function
    Public Function ImportXLRangeAsXLC(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return DoExternalCall(Function() Target.ImportXLRangeAsXLC(vFromXL, vNameToUse, vOKToReplaceSel))
    End Function
    Public Function ImportXLRangeAsXLS(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return DoExternalCall(Function() Target.ImportXLRangeAsXLS(vFromXL, vNameToUse, vOKToReplaceSel))
    End Function
    Public Function ImportXLRangeAsPPTTable(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return DoExternalCall(Function() Target.ImportXLRangeAsPPTTable(vFromXL, vNameToUse, vOKToReplaceSel))
    End Function

    Public Function QuickGrabFromXL(Optional vArgs As Object = Nothing) As Integer
        Return DoExternalCall(Function() Target.QuickGrabFromXL(vArgs))
    End Function

    ''' <summary>
    ''' Takes an Object-returning delegate and returns its value, or Nothing if anything fails along
    ''' the way.
    ''' </summary>
    Protected Shared Function DoExternalCall(methodToCall As Func(Of Object)) As Object

        Dim dispatcher As System.Windows.Threading.Dispatcher

        dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher

        ' The ParamObject carries this call's frame and delegate to DoOnMta, and carries the
        ' result back.
        Dim param As New ParamObject(methodToCall)

        If dispatcher Is Nothing Then
            Utilities.Logger.LogError("Failed to obtain Dispatcher in DoExternalCall", 4)
            Return Nothing
        End If

        Try

            ' This only queues DoOnMta; it cannot run until PushFrame below starts pumping
            ' messages.
            dispatcher.BeginInvoke(
                                System.Windows.Threading.DispatcherPriority.Normal,
                                New System.Windows.Threading.DispatcherOperationCallback(AddressOf DoOnMta), param)

            Utilities.Logger.LogDebug("BeginInvoke complete.  Waiting for Dispatcher.PushFrame.", 4)

            ' Blocks here while still dispatching messages, until UnblockDispatcher sets Continue
            ' to False on this same frame.
            System.Windows.Threading.Dispatcher.PushFrame(param.Frame)

            Utilities.Logger.LogDebug("Original frame restored. Execution continues.", 4)

            ' Result is only assigned when the delegate returns normally, so it is Nothing after a
            ' thrown call.
            Return param.Result

        Catch ex As Exception
            ' Catches failures from queuing or from the nested frame itself, not from the
            ' delegate, which fails on the worker thread.
            Utilities.Logger.LogError("", ex, 4)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs on the dispatcher thread inside the pushed frame. Its return value is discarded,
    ''' because the DispatcherOperation from BeginInvoke is never read.
    ''' </summary>
    Private Shared Function DoOnMta(param As Object) As Object
        Dim myParam = DirectCast(param, ParamObject)
        If myParam Is Nothing Then
            Utilities.Logger.LogError("ParamObject required")
            Return Nothing
        End If
        ' A new .NET thread defaults to the multithreaded apartment, so the COM call runs there
        ' and not on the dispatcher thread.
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Utilities.Logger.LogInfo("Initiating cross-process call.")
                                              myParam.Result = myParam.MethodToInvoke()
                                              Utilities.Logger.LogInfo("Completed cross-process call.  Canceling frame.")
                                          Catch ex As Exception
                                              Utilities.Logger.LogError(ex)
                                          Finally
                                              ' Finally ends the frame even when the call throws;
                                              ' without it, DoExternalCall would never get past
                                              ' PushFrame.
                                              UnblockDispatcher(myParam.Frame)
                                          End Try
                                      End Sub)

        Try
            t.Start()

        Catch ex As Exception
            ' Only happens if thread
            ' could not be created.

            UnblockDispatcher(myParam.Frame)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Ends the nested frame that DoExternalCall pushed, so its PushFrame returns.
    ''' </summary>
    Private Shared Sub UnblockDispatcher(frame As System.Windows.Threading.DispatcherFrame)
        frame.Continue = False
    End Sub

    ''' <summary>
    ''' Holds the state for one call, shared between the dispatcher thread and the worker thread.
    ''' </summary>
    Public Class ParamObject
        Private ReadOnly _frame As Object
        Private ReadOnly _methodToInvoke As Func(Of Object)

        Public Sub New(method As Func(Of Object))
            ' Each instance gets its own frame, so ending it releases only the PushFrame waiting
            ' on this call.
            _frame = New System.Windows.Threading.DispatcherFrame()
            _methodToInvoke = method
        End Sub
        Public ReadOnly Property MethodToInvoke As Func(Of Object)
            Get
                Return _methodToInvoke
            End Get
        End Property
        Public ReadOnly Property Frame As System.Windows.Threading.DispatcherFrame
            Get
                Return DirectCast(_frame, System.Windows.Threading.DispatcherFrame)
            End Get
        End Property
        ''' <summary>
        ''' Written by the worker thread and read by DoExternalCall only after the frame has ended.
        ''' </summary>
        Public Result As Object
    End Class

End Class

Partial Public Class WordExternalCalls
    Inherits ExternalCalls

    Protected Overrides ReadOnly Property Target As Object
        Get
            ' Each read creates a new instance from this ProgID, so every wrapper call talks to a
            ' fresh object.
            Return CreateObject("LanteRen_NET.iGlobal")
        End Get
    End Property

    Public Function BuildWordTableCalledFromXL(Optional ByVal vArgs As Object = Nothing) As Integer
        Return DoExternalCall(Function() Target.BuildWordTableCalledFromXL(vArgs))
    End Function
    Public Function BuildTabbedTableCalledFromXL(Optional ByVal vArgs As Object = Nothing) As Integer
        Return DoExternalCall(Function() Target.BuildTabbedTableCalledFromXL(vArgs))
    End Function
    Public Function WarnHaltTrackChanges() As Boolean
        ' A failed call returns Nothing, which converts to False.
        Return DoExternalCall(Function() Target.WarnHaltTrackChanges())
    End Function

End Class

Partial Public Class PowerPointExternalCalls
    Inherits ExternalCalls

    Protected Overrides ReadOnly Property Target As Object
        Get
            Return CreateObject("DMPresLinkPPT_NET.iGlobalExternal")
        End Get
    End Property

    Public Function ImportCSV(csv As String) As Boolean
        ' When the import succeeds, the lambda returns True; CInt turns this into -1, which
        ' converts back to True. A failure gives Nothing, which becomes 0 and then False.
        Return CInt(DoExternalCall(Function()
                                       Target.ImportCSV(csv)
                                       Return True
                                   End Function))
    End Function
    Public Function BuildEmbWordTableFromXL(Optional vVar As Object = Nothing) As Integer
        Return DoExternalCall(Function() Target.BuildEmbWordTableFromXL(vVar))
    End Function

    Public Function MakeTableOutline() As Integer
        Return DoExternalCall(Function() Target.MakeTableOutline())
    End Function
    Public Function ImportCellFromXLAsTextFromPPA(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return DoExternalCall(Function() Target.ImportCellFromXLAsTextFromPPA(vFromXL, vNameToUse, vOKToReplaceSel))
    End Function
    Public Function ImportFromXLAsPictureFromPPA(Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
        Return DoExternalCall(Function() Target.ImportFromXLAsPictureFromPPA(vNameToUse, vOKToReplaceSel))
    End Function
    Public Function ImportSheetAreaFromPPA(Optional ByVal vFromXL As Boolean = False, Optional ByVal vEmbedded As Boolean = False) As Integer
        ' Unlike the three-argument imports, this one and ImportBookAreaFromPPA pass only the two
        ' flags, with no name or replace-selection argument.
        Return DoExternalCall(Function() Target.ImportSheetAreaFromPPA(vFromXL, vEmbedded))
    End Function
    Public Function ImportBookAreaFromPPA(Optional ByVal vFromXL As Boolean = False, Optional ByVal vEmbedded As Boolean = False) As Integer
        Return DoExternalCall(Function() Target.ImportBookAreaFromPPA(vFromXL, vEmbedded))
    End Function

End Class
