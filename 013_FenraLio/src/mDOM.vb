' Keeps the process-wide state shared by every browser-helper instance: the helper, hook and timer
' collections, the two library objects and the hot-key hook handle. Init creates each of these
' only if it is missing, so repeated calls are harmless. Terminate disposes the libraries only
' after the helper collection is empty. A keyboard hook procedure sends each key event to the
' helper whose window is inside the foreground window. It also has a message-box helper that owns
' the box to a raw window handle.
Option Explicit On

Imports DMCoiCom
Imports DMUtilities
Imports DMVBLib

Module mDOM

#Region "Declarations"

    ''' <summary>
    ''' One entry per active helper. The key hook and Terminate both read this collection, so it
    ''' must exist, through Init, before either runs.
    ''' </summary>
    Public gCollBHO As Collection
    Public gCollHook As Collection
    Public gCollTimer As Collection

    Public oDMVBLib As diDMVBLib
    Public oDMLinkLib As diDMLinkLib

    Public gHotKeyHwnd As Integer
    Public gHotKeyHook As IntPtr

    ''' <summary>
    ''' Keyboard hook procedure. It finds the first registered helper whose ActiveHwnd is a child of
    ''' the foreground window and lets that helper handle the key.
    ''' </summary>
    Public Function BHOKeyListener(ByVal uCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

        On Error GoTo BHOKeyListener_Error

        Dim rBHO As iDMBHO = Nothing

        Dim vHWND As IntPtr

        Dim J As Integer

        ' Only HC_ACTION events are offered to a helper; any other code goes straight to the next
        ' hook.
        If uCode = Win.HC_ACTION Then

            vHWND = Win.GetForegroundWindow

            ' Collection is 1-based, so the loop runs from 1 to Count.
            For J = 1 To gCollBHO.Count
                rBHO = gCollBHO.Item(J)
                If Win.IsChild(vHWND, rBHO.ActiveHwnd) Then Exit For
                ' Cleared on each miss, so rBHO is still set after the loop only when a match
                ' caused Exit For.
                rBHO = Nothing
            Next J

            If rBHO IsNot Nothing Then
                ' When the helper reports the key as handled, the procedure returns 0 without
                ' calling the next hook.
                If rBHO.KeyListener(CInt(wParam), CInt(lParam)) Then
                    BHOKeyListener = 0
                    Exit Function
                End If

            End If

        End If

        BHOKeyListener = Win.CallNextHookEx(0, uCode, wParam, lParam)

        Exit Function


BHOKeyListener_Error:

        ' Any error still passes the event on, so a failure here does not break the rest of the
        ' hook chain.
        BHOKeyListener = Win.CallNextHookEx(0, uCode, wParam, lParam)

    End Function

    Sub Terminate()
        ' Other helpers still use the shared libraries, so disposal waits until the last one has
        ' left the collection.
        If gCollBHO.Count > 0 Then Exit Sub

        oDMLinkLib.Dispose()
        oDMVBLib.Dispose()

    End Sub

#End Region


    ''' <summary>
    ''' Makes the shared state once per process: the BHO, hook and timer lists and the two libraries.
    ''' False, with the reason in rResult, when a library cannot be made.
    ''' </summary>
    Public Function Init(ByRef rResult As String) As Boolean
        Try
            ' Each item is created only when it is missing. Calling Init again reuses the existing
            ' objects.
            If gCollBHO Is Nothing Then gCollBHO = New Collection
            If gCollHook Is Nothing Then gCollHook = New Collection
            If gCollTimer Is Nothing Then gCollTimer = New Collection
            If oDMVBLib Is Nothing Then oDMVBLib = New diDMVBLib
            If oDMLinkLib Is Nothing Then oDMLinkLib = New diDMLinkLib
            Return True
        Catch ex As Exception
            rResult = "FenraLio failed to load its libraries: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>A message box over the window vHwnd.</summary>
    Public Function MsgBoxHelper(ByVal vHwnd As Integer, ByVal vMsg As String, Optional ByVal vButtons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal vCaption As String = "") As MsgBoxResult
        ' The NativeWindow wraps the raw handle so MessageBox can take it as its owner. With vHwnd
        ' 0 the box is shown with an unassigned wrapper.
        Dim lOwner As New System.Windows.Forms.NativeWindow
        If vHwnd <> 0 Then lOwner.AssignHandle(New IntPtr(vHwnd))
        Try
            ' And 7 keeps only the low three bits, which select the button set in MsgBoxStyle.
            ' MsgBoxResult and DialogResult share numeric values, so the result casts across
            ' directly.
            Return CType(System.Windows.Forms.MessageBox.Show(lOwner, vMsg, vCaption, CType(vButtons And 7, System.Windows.Forms.MessageBoxButtons)), MsgBoxResult)
        Finally
            ' Releases the handle so the wrapper stops holding a window that belongs to someone
            ' else.
            If vHwnd <> 0 Then lOwner.ReleaseHandle()
        End Try
    End Function

    Public Function DMCoiCom() As Global.DMCoiCom.DMCoiLib
        Return Global.DMCoiCom.Globals.CoiLib
    End Function
End Module
