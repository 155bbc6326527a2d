Imports BrataRex
Imports DMInterfaces.iEnum
Imports DMVBLibB.iEnum
Imports DMInterfaces.iXprbtn
Imports DMVBLibB_NET
Imports EvtaTra.UIControls.VBCompatibleControls


Partial Public Class fAccessLevel

    Public AdminPassword As String
    Public AccessLevel As ConstAccessLevel
    Public MsgBoxCaption As String


    ''' <summary>
    ''' A default parent handle of Nothing means IntPtr.Zero and is passed on unchanged. Captions
    ''' are assigned after InitializeComponent because the named controls exist only from then on.
    ''' </summary>
    Public Sub New(Optional ByVal parentWindowHandle As IntPtr = Nothing)
        MyBase.New(parentWindowHandle)

        InitializeComponent()

        QAbtnOK.Caption = "OK"
        QAbtnCancel.Caption = "Cancel"
        lblPassword.Caption = "Password:"
        lblPassword.Accelerator = "P"
        fmAccessLevel.Caption = "Permission level"
        QArbtnAdminLevel.Caption = "Administrator"
        QArbtnAdminLevel.Accelerator = "A"
        QArbtnAdminLevel.ControlTipText = "Administrator permission level allows full privileges in the editing of application data"
        QArbtnUserLevel.Caption = "User"
        QArbtnUserLevel.Accelerator = "U"
        QArbtnUserLevel.ControlTipText = "User permission level allows full privileges in the editing of application data created by the user"

    End Sub


    ''' <summary>
    ''' Shows the access level the caller gave.
    ''' </summary>
    Private Sub UserForm_Activate() Handles Me.Activated
        QArbtnAdminLevel.Value = AccessLevel >= ConstAccessLevel.AdminLevel
        QArbtnUserLevel.Value = Not QArbtnAdminLevel.Value
    End Sub


    ''' <summary>
    ''' Closes the window, and ShowDialog returns False.
    ''' </summary>
    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnCancel.Click

        Me.DialogResult = False

    End Sub


    ''' <summary>
    ''' The level chosen becomes AccessLevel; rising to the administrator's takes AdminPassword (the
    ''' default administrator password when none is set), else the window stays open. Setting
    ''' DialogResult closes the window, and ShowDialog returns True to the caller.
    ''' </summary>
    Private Sub QAbtnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnOK.Click

        If Not QArbtnAdminLevel.Value Then
            AccessLevel = ConstAccessLevel.UserLevel
        ElseIf AccessLevel < ConstAccessLevel.AdminLevel Then
            If QAtxtPassword.Password <> If(String.IsNullOrEmpty(AdminPassword), mConst.dmDefaultAdminPassword, AdminPassword) Then
                iScreen.DMMsgBox("", "The password is not correct.", MsgBoxStyle.Exclamation, MsgBoxCaption, Nothing, 0UI)
                Return
            End If
            AccessLevel = ConstAccessLevel.AdminLevel
        End If
        Me.DialogResult = True

    End Sub


    ''' <summary>
    ''' Every "?" and "&amp;" becomes "_", so the accepted password never contains them. Example:
    ''' "a&amp;b?" becomes "a_b_".
    ''' </summary>
    Private Sub QAtxtPassword_Change(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAtxtPassword.PasswordChanged

        ' Replace illegal characters in ActiveX controls with underscores
        Dim cleaned As String = Replace(Replace(QAtxtPassword.Password, "?", "_"), "&", "_")
        If cleaned <> QAtxtPassword.Password Then QAtxtPassword.Password = cleaned

    End Sub
End Class
