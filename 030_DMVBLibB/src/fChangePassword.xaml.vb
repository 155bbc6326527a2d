Partial Public Class fChangePassword

    Public Password As String


    Private ReadOnly gCurrentPassword As String
    Private ReadOnly gMsgBoxCaption As String

    ''' <summary>
    ''' Asks for a new password twice; the current one may not be given again.
    ''' </summary>
    Public Sub New(vCurrentPassword As String, vMsgBoxCaption As String, vOwnerHandle As IntPtr)
        MyBase.New(vOwnerHandle)
        InitializeComponent()
        gCurrentPassword = vCurrentPassword
        gMsgBoxCaption = vMsgBoxCaption
    End Sub

    ''' <summary>
    ''' Takes the new password when both entries match, aren't blank and differ from the current
    ''' one; otherwise says why and stays open.
    ''' </summary>
    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        Dim problem As String = Nothing
        If String.IsNullOrEmpty(QAtxtNewPassword.Password) Then
            problem = "Please enter a new password."
        ElseIf QAtxtNewPassword.Password <> QAtxtConfirmPassword.Password Then
            problem = "The new password and its confirmation differ."
        ElseIf QAtxtNewPassword.Password = gCurrentPassword Then
            problem = "The new password must differ from the current one."
        End If
        If problem IsNot Nothing Then
            iScreen.DMMsgBox("", problem, MsgBoxStyle.Exclamation, gMsgBoxCaption, HWnd)
            Return
        End If
        Password = QAtxtNewPassword.Password
        mDOM.bCancel = False
        Close()
    End Sub

    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        mDOM.bCancel = True
        Close()
    End Sub
End Class
