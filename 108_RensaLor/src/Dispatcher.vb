' Exposes DispatcherBase to COM under a fixed ProgId and Guid, and routes string action IDs to its
' methods by late binding. An action ID and optional tag arrive at CallByActionID, which uses
' CallByName to call the method of that name on this instance. For "CaptureGenericUndo",
' GetArguments first reads the range and undo text from the event's named properties. Dispose,
' reached directly or through AppDisconnect, tears down the shared library state once. Each
' command override runs its base implementation through
' MainThreadExecutor.SyncExecuteOnNewStaThread and logs any exception instead of letting it
' escape.
Imports DMUtilities
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ProgId("RensaLor.Dispatcher")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Runtime.InteropServices.Guid("31357a76-2bc8-43cd-853b-f122780b78eb")>
Partial Public Class Dispatcher
    Inherits DispatcherBase
    Implements ICoiComponent, IDisposable

    ''' <summary>
    ''' Indicates whether the instance has been disposed.
    ''' </summary>
    Private _isDisposed As Boolean


    ''' <summary>
    ''' Matches the action ID exactly against nine chart and cell formatting paste IDs; any other
    ''' string, including an empty one, falls through to False.
    ''' </summary>
    Private Function IsChartFormatPasteOperation(ByVal actionId As String) As Boolean
        Select Case actionId
            Case "PasteChartSizing", "PasteBorders", "PasteAxesGridlines", "PasteAxesAndGridlines", "PasteFontsTextSize", _
                 "PasteFontsAndTextSize", "PasteAreaFills", "PasteAllFormatting", "ApplySourceCellFormatting"
                Return True
        End Select

        Return False
    End Function


    ''' <summary>
    ''' Takes a DM macro actionID as teh component provider interface expects
    ''' it and calls the corressponding function in this class.
    ''' </summary>
    ''' <param name="vActionID"></param>
    ''' <returns>0 if succeeds, else error code</returns>
    Private Function CallByActionID(ByVal vActionID As String, ByVal vTag As String, ByRef rRetVal As Object, args As List(Of Object)) As Integer
        ' CallByName resolves vActionID against this instance's methods at run time, so an unknown
        ' name or a wrong argument count throws here and is turned into an error code below.
        Try
            ' With no tag, the collected args are passed as the method's parameters; for example
            ' "CaptureGenericUndo" with args {range, "Undo text"} becomes
            ' CaptureGenericUndo(range, "Undo text").
            If vTag = "" Then
                rRetVal = If(args.Any(),
                         CallByName(Me, vActionID, CallType.Method, args.ToArray()),
                         CallByName(Me, vActionID, CallType.Method))
            Else
                ' A non-empty tag always becomes the first parameter, and any collected args
                ' follow it in their original order.
                rRetVal = If(args.Any(),
                         CallByName(Me, vActionID, CallType.Method, (New Object() {vTag}).Concat(args).ToArray()),
                         CallByName(Me, vActionID, CallType.Method, vTag))
            End If

            ' Clears any Err state left behind by the invoked method, so success is reported as 0
            ' with no stale error.
            Err.Clear()
            Return 0
        Catch ex As Exception
            ' Returns the VB Err number set for the caught exception instead of rethrowing, so the
            ' caller only ever sees an integer result.
            Return Err.Number
        End Try
    End Function


    ''' <summary>
    ''' Builds the late-bound parameter list for an action; "CaptureGenericUndo" is the only action
    ''' that yields arguments, and every other ID gets an empty list.
    ''' </summary>
    Private Shared Function GetArguments(ByVal actionId As String, ByVal evt As BelreVo.Interop.CoiDirector.ICoiEvent) As List(Of Object)
        Dim args As List(Of Object) = New List(Of Object)

        Try
            Select Case actionId
                Case "CaptureGenericUndo"
                    ' Range is added before UndoText so the list order matches the parameter order
                    ' of CaptureGenericUndo(vGenericRange, vUndoRedoDisplayName).
                    AddArgumentIfExist(args, "RensaLor.CaptureGenericUndo.Range", CType(evt, BelreVo.Interop.CoiDirector.ICoiEvent2))
                    AddArgumentIfExist(args, "RensaLor.CaptureGenericUndo.UndoText", CType(evt, BelreVo.Interop.CoiDirector.ICoiEvent2))
            End Select
        Catch ex As Exception
            ' A failing cast to ICoiEvent2 or a failing property read is logged, not thrown, and
            ' whatever arguments were already added are still returned.
            EvtaTra.Utilities.Logger.LogError("Failed to get arguments to CallByActionID.", ex)
        End Try

        Return args
    End Function

    ''' <summary>
    ''' Adds a value only when the event carries a property with that name, so an absent property
    ''' shortens the list instead of adding Nothing.
    ''' </summary>
    Private Shared Sub AddArgumentIfExist(ByRef args As List(Of Object), ByVal argName As String, ByVal evt As BelreVo.Interop.CoiDirector.ICoiEvent2)
        If evt.PropertyExists(argName) Then
            args.Add(evt.GetProperty(argName))
        End If
    End Sub

    ''' <summary>
    ''' Returns True to indicate that the host app may run.
    ''' </summary>
    Public Function LicenseCheck() As Boolean Implements ICoiComponent.LicenseCheck
        ' Always grants permission; no check is made here.
        LicenseCheck = True
    End Function

    ''' <summary>
    ''' A disconnect from the host goes through the same one-time teardown as a direct Dispose call.
    ''' </summary>
    Public Sub AppDisconnect() Implements ICoiComponent.AppDisconnect
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' The dispose pattern of which this method is a part provides the 
    ''' means to properly unload all DM components once Excel is closing.
    ''' Since Excel does not index and terminate our component consistently, 
    ''' we need to carefully unload every DM component to avoid Excel 
    ''' freezing abnormally while shutting down.
    ''' </summary>
    Public Sub Dispose() Implements ICoiComponent.Dispose, IDisposable.Dispose
        ' Every exception raised during teardown is swallowed by the empty Catch, so Dispose never
        ' throws to its caller.
        Try
            ' The busy state object is disposed when the Using block exits, and that includes the
            ' early Exit Sub below.
            Using New DMVBLibB.iDMState(DMVBLibB.DMState.iDMStateBusy)
                ' A second call, or a call made while the library is not loaded, does nothing,
                ' which keeps the teardown from running twice.
                If _isDisposed Or Not mLib.gLoaded Then Exit Sub

                'Terminate all library objects, as well as this class itself
                mDOM.Terminate()
                ' Both flags are set only after mDOM.Terminate returns; if Terminate throws, they
                ' stay unchanged and a later Dispose call tries again.
                mLib.gLoaded = False
                _isDisposed = True

                'The class can manage unmanaged memory. The object is implemented
                'in a way that its dispose method cannot be called more than once. 
                'This prevents other options from calling the class' destructor which 
                'is the right thing to do once the finalizer has been suppressed.
                GC.SuppressFinalize(Me)

                'Set objects to nothing. However, objects cannot be disposed twice.
                'Call .Dispose directly on references before setting them to 
                'nothing. This addresses COM objects that need to be released for 
                'an EXE to end, they need to be released explicitly
                If Not oDMVBLib Is Nothing Then oDMVBLib.Dispose()
                ' Only oDMVBLib is disposed before its reference is cleared; the other shared
                ' references are simply set to Nothing.
                oDMVBLib = Nothing
                oDMXLLib = Nothing
                HostApp = Nothing
                CoiDirector = Nothing
                SettingsMgr = Nothing
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Admin-status refresh follows the pattern shared by all overrides below: the base call runs
    ''' inside MainThreadExecutor.SyncExecuteOnNewStaThread, and only the exception message is
    ''' logged.
    ''' </summary>
    Public Overrides Sub UpdateIsAdmin()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.UpdateIsAdmin)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub UpdateAdminMenus()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.UpdateAdminMenus)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Function RunDMMacro(vIndex As Object, vVar As Object) As Object
        Try
            ' A lambda is used here instead of AddressOf because the base call needs the two
            ' arguments and its result must be passed back out of the executor.
            Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() As Object
                                                                    Return MyBase.RunDMMacro(vIndex, vVar)
                                                                End Function)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
        ' Reached only when the executor or the base macro threw, so callers get Nothing for a
        ' failed macro.
        Return Nothing
    End Function

    Public Overrides Sub ShowHotKeyManager()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.ShowHotKeyManager)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Undo errors are logged and dropped, so a COM caller gets no signal that the undo failed.
    ''' </summary>
    Public Overrides Sub DMUndo()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.DMUndo)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMRedo()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.DMRedo)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SetDMUndo()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SetDMUndo)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SetGenericUndo()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SetGenericUndo)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This is the method that CallByActionID reaches for "CaptureGenericUndo", with the range and
    ''' text taken from the event by GetArguments.
    ''' </summary>
    Public Overrides Sub CaptureGenericUndo(vGenericRange As Excel.Range, vUndoRedoDisplayName As String)
        Try
            ' The lambda captures both parameters so the base method receives them inside the
            ' executor.
            MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CaptureGenericUndo(vGenericRange, vUndoRedoDisplayName))
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ToggleAutoColor()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.ToggleAutoColor)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub DMOnEntry()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.DMOnEntry)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub FL2AutoColor()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.FL2AutoColor)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Like every override here, this adds no logic of its own beyond the executor hop and the
    ''' error logging around the base call.
    ''' </summary>
    Public Overrides Sub RunAutoColor()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.RunAutoColor)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ToggleBlackFontsSetting()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.ToggleBlackFontsSetting)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ToggleToolbar()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.ToggleToolbar)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ShowFastTrackExamplesWorkbook()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.ShowFastTrackExamplesWorkbook)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ShowFastTrackUserSettings()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.ShowFastTrackUserSettings)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub ShowFastTrackHelp()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.ShowFastTrackHelp)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SmartCopyRight()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SmartCopyRight)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' If the base audit throws, the message is logged and control returns normally, so a caller
    ''' cannot tell success from failure.
    ''' </summary>
    Public Overrides Sub RunAudit()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.RunAudit)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub LaunchBelreVo()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.LaunchBelreVo)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub InsertActiveGraph()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.InsertActiveGraph)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SmartCopyDown()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SmartCopyDown)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SmartFormulaTranspose()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SmartFormulaTranspose)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SmartFormulaColumnSpacing()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SmartFormulaColumnSpacing)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SmartFormulaRowSpacing()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SmartFormulaRowSpacing)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Date filling runs only through the executor; calling MyBase.SmartFillDates directly would
    ''' skip that routing and the exception logging.
    ''' </summary>
    Public Overrides Sub SmartFillDates()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SmartFillDates)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SmartFillNumbers()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SmartFillNumbers)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SmartPrecedents()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SmartPrecedents)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    Public Overrides Sub SmartDependents()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.SmartDependents)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Last of the wrapped commands; a new override added here should keep the same Try, executor
    ''' call and Logger.LogError shape so exceptions stay inside this class.
    ''' </summary>
    Public Overrides Sub AddBookmark()
        Try
            MainThreadExecutor.SyncExecuteOnNewStaThread(AddressOf MyBase.AddBookmark)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
    End Sub
End Class
