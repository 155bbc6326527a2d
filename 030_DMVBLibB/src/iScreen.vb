' Offers screen and message box helpers: the desktop work area, a bitmap from a GDI handle, and
' two message boxes, one WPF and one Windows Forms. Both message boxes turn a VB MsgBoxStyle into
' the target library's button and icon enums. They do this by masking the style's button bits with
' 7 and its icon bits with 120. In global silent mode nothing is shown. DMMsgBoxWPF picks a fixed
' answer and logs it, and DMMsgBox hands silent calls to DMMsgBoxWPF and converts that answer.
Imports System.Drawing
Imports DMUtilities
Imports EvtaTra.Utilities

Public Class iScreen
    Const SM_CXSCREEN = 0
    Const SM_CYSCREEN = 1

    ''' <summary>
    ''' The function's own return variable is passed as the buffer that SystemParametersInfo fills.
    ''' The result is the desktop area not covered by the taskbar, in pixels.
    ''' </summary>
    Private Function GetWorkArea() As DMUtilities.Win.RECT
        Const SPI_GETWORKAREA = 48
        'returns work area in pixels
        Call Win.SystemParametersInfo(SPI_GETWORKAREA, 1, GetWorkArea, 0)
        Return GetWorkArea
    End Function
    
    Public Function CreateBitmapPicture(hBmp As IntPtr, Optional hPal As IntPtr = Nothing) As Image
        If IsNothing(hPal) Then hPal = IntPtr.Zero

        ' A zero palette handle means the bitmap is made without a palette.
        Return Image.FromHbitmap(hBmp, hPal)
    End Function

    Public Shared Function DMMsgBoxWPF(Optional vRoutineName As String = "", Optional vPrompt As String = "",
                                                          Optional vButtons As MsgBoxStyle = MsgBoxStyle.OkOnly,
                                                          Optional vTitle As String = "") As System.Windows.MessageBoxResult
        Try
            If UIExtensions.IsGlobalMsgBoxSilentModeOn Then
                Dim rtnResult As System.Windows.MessageBoxResult
                ' Silent answers by button set: OkOnly and OKCancel give OK, YesNoCancel and YesNo
                ' give Yes, AbortRetryIgnore and RetryCancel give Cancel. For example, YesNo Or
                ' Question is 36, and 36 And 7 = 4, so the answer is Yes. Masked values 6 and 7
                ' leave rtnResult at None.
                Select Case vButtons And 7 '<-------> Add 7 for proper masking because need 3 bits, i.e. 7 = 111
                    Case 0, 1
                        rtnResult = System.Windows.MessageBoxResult.OK
                    Case 3, 4
                        rtnResult = System.Windows.MessageBoxResult.Yes
                    Case 2, 5
                        rtnResult = System.Windows.MessageBoxResult.Cancel
                End Select
                Logger.LogWarning("Message:[" & vPrompt & "] Response:[" & mDOM.GetMsgBoxResultDescription(rtnResult) & "]")
                Return rtnResult
            End If
            Dim msgButtonsStyle As System.Windows.MessageBoxButton
            Dim msgButtonIcon As System.Windows.MessageBoxImage
            msgButtonsStyle = MessageBoxButtonsFromMsgBoxStyleWPF(vButtons)
            msgButtonIcon = MessageIconFromButtonStyleWPF(vButtons)
            ' The caption is always "BelreVo"; vTitle is not used on this path. If Show throws,
            ' the error is logged and the function returns its default, MessageBoxResult.None.
            Return System.Windows.MessageBox.Show(vPrompt, "BelreVo", msgButtonsStyle, msgButtonIcon)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Windows Forms has all six VB button sets, so each masked value from 0 to 5 maps to its own
    ''' set, and anything else becomes OK.
    ''' </summary>
    Private Shared Function MessageBoxButtonsFromMsgBoxStyle(vButtons As MsgBoxStyle) As System.Windows.Forms.MessageBoxButtons
        Try
            Select Case vButtons And 7 '<-------> Add 7 for proper masking because need 3 bits, i.e. 7 = 111
                Case 0
                    Return System.Windows.Forms.MessageBoxButtons.OK
                Case 1
                    Return System.Windows.Forms.MessageBoxButtons.OKCancel
                Case 4
                    Return System.Windows.Forms.MessageBoxButtons.YesNo
                Case 3
                    Return System.Windows.Forms.MessageBoxButtons.YesNoCancel
                Case 2
                    Return System.Windows.Forms.MessageBoxButtons.AbortRetryIgnore
                Case 5
                    Return System.Windows.Forms.MessageBoxButtons.RetryCancel
                Case Else
                    Return System.Windows.Forms.MessageBoxButtons.OK
            End Select
        Catch ex As Exception
            Logger.LogError("Failed to convert from MsgBoxStyle to MessageBoxButtons", ex)
            Return System.Windows.Forms.MessageBoxButtons.OK
        End Try
    End Function

    ''' <summary>
    ''' Wraps a raw window handle as an IWin32Window, so a Forms message box can be given an owner
    ''' from a bare handle.
    ''' </summary>
    Public Class WindowWrapper
        Implements System.Windows.Forms.IWin32Window
        Public Sub New(hwnd As IntPtr)
            _handle = hwnd
        End Sub

        Private _handle As IntPtr

        Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return _handle
            End Get
        End Property
    End Class

    ''' <summary>
    ''' WPF has no AbortRetryIgnore or RetryCancel, so the masked values 2 and 5 fall through to OK
    ''' with this method.
    ''' </summary>
    Private Shared Function MessageBoxButtonsFromMsgBoxStyleWPF(vButtons As MsgBoxStyle) As System.Windows.MessageBoxButton
        Try
            Select Case vButtons And 7 '<-------> Add 7 for proper masking because need 3 bits, i.e. 7 = 111
                Case 0
                    Return System.Windows.MessageBoxButton.OK
                Case 1
                    Return System.Windows.MessageBoxButton.OKCancel
                Case 4
                    Return System.Windows.MessageBoxButton.YesNo
                Case 3
                    Return System.Windows.MessageBoxButton.YesNoCancel
                Case Else
                    Return System.Windows.MessageBoxButton.OK
            End Select
        Catch ex As Exception
            Logger.LogError("Failed to convert from MsgBoxStyle to MessageBoxButton", ex)
            Return System.Windows.MessageBoxButton.OK
        End Try
    End Function

    ''' <summary>
    ''' Mask 120 (&amp;H78) keeps the icon bits. Critical 16 gives Error and Exclamation 48 gives
    ''' Exclamation, while a sum that matches no single icon, such as &amp;H50, gives None.
    ''' </summary>
    Private Shared Function MessageIconFromButtonStyle(vButtons As MsgBoxStyle) As System.Windows.Forms.MessageBoxIcon
        Try
            Select Case vButtons And 120
                Case &H30
                    Return System.Windows.Forms.MessageBoxIcon.Exclamation
                Case &H40
                    Return System.Windows.Forms.MessageBoxIcon.Information
                Case &H10
                    Return System.Windows.Forms.MessageBoxIcon.Error
                Case &H20
                    Return System.Windows.Forms.MessageBoxIcon.Question
                Case Else
                    Return System.Windows.Forms.MessageBoxIcon.None
            End Select
        Catch ex As Exception
            Logger.LogError("Failed to convert from MsgBoxStyle to MessageBoxIcon", ex)
            Return System.Windows.Forms.MessageBoxIcon.None
        End Try
    End Function

    ''' <summary>
    ''' Same icon mapping as the Forms version, only into WPF's MessageBoxImage.
    ''' </summary>
    Private Shared Function MessageIconFromButtonStyleWPF(vButtons As MsgBoxStyle) As System.Windows.MessageBoxImage
        Try
            Select Case vButtons And 120
                Case &H30
                    Return System.Windows.MessageBoxImage.Exclamation
                Case &H40
                    Return System.Windows.MessageBoxImage.Information
                Case &H10
                    Return System.Windows.MessageBoxImage.Error
                Case &H20
                    Return System.Windows.MessageBoxImage.Question
                Case Else
                    Return System.Windows.MessageBoxImage.None
            End Select
        Catch ex As Exception
            Logger.LogError("Failed to convert from MsgBoxStyle to MessageBoxIcon", ex)
            Return System.Windows.MessageBoxImage.None
        End Try
    End Function


    ''' <summary>
    ''' The folder of the user's settings files, as iFileLocations gives it.
    ''' </summary>
    Public Const msfile As Integer = 1

    ''' <summary>
    ''' A message box with the style's buttons and icon, owned by vOwner when given. In silent mode
    ''' nothing is shown: the answer DMMsgBoxWPF would give is logged and returned.
    ''' </summary>
    Public Shared Function DMMsgBox(Optional vRoutineName As String = "", Optional vPrompt As String = "",
                                    Optional vButtons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional vTitle As String = "",
                                    Optional vOwner As Object = Nothing, Optional vTimeout As UInteger = 0UI) As MsgBoxResult
        Try
            If UIExtensions.IsGlobalMsgBoxSilentModeOn Then
                ' WPF's OK 1, Cancel 2 and Yes 6 have the same numbers as MsgBoxResult Ok, Cancel
                ' and Yes, so the cast keeps the silent answer.
                Return CType(DMMsgBoxWPF(vRoutineName, vPrompt, vButtons, vTitle), MsgBoxResult)
            End If
            Dim owner As System.Windows.Forms.IWin32Window = TryCast(vOwner, System.Windows.Forms.IWin32Window)
            ' An IWin32Window is used as it is and an IntPtr is wrapped. Any other owner value
            ' leaves owner Nothing, and the box is shown without one.
            If owner Is Nothing AndAlso TypeOf vOwner Is IntPtr Then owner = New WindowWrapper(CType(vOwner, IntPtr))
            ' An empty title uses mConst.dmPlainCaption. DialogResult values from 1 to 7 have the
            ' same numbers as MsgBoxResult, so the cast gives the matching VB answer. If an error
            ' is logged, the default, 0, is returned.
            Return CType(System.Windows.Forms.MessageBox.Show(owner, vPrompt, If(String.IsNullOrEmpty(vTitle), mConst.dmPlainCaption, vTitle),
                                                       MessageBoxButtonsFromMsgBoxStyle(vButtons), MessageIconFromButtonStyle(vButtons)), MsgBoxResult)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Function
End Class
