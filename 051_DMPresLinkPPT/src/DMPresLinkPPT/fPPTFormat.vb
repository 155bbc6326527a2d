' Shows a hosted format control in a modal dialog when the control raises its show event, and
' hides it on the control's hide event or the close button.
Imports System.Windows.Forms

Namespace DMPresLinkPPT
Partial Public Class fPPTFormat
    Public Sub New()
        InitializeComponent()
        ' Subscribe after InitializeComponent so the hosted child already exists.
        AddHandler PPTFormatUserControl.ShouldShowEvent, AddressOf OnShouldShow
        AddHandler PPTFormatUserControl.ShouldHideEvent, AddressOf OnShouldHide
    End Sub

    ''' <summary>
    ''' Loads the control on the selected shapes; it shows the form when there are some.
    ''' </summary>
    Public Function Init() As Boolean
        Return PPTFormatUserControl.Init()
    End Function

    Private ReadOnly Property PPTFormatUserControl() As PPTFormatControl
        Get
            ' TryCast yields Nothing when the child is another type.
            Return TryCast(ctlPPTFormat.Child, PPTFormatControl)
        End Get
    End Property

    Private Sub OnShouldShow(sender As Object, e As EventArgs)
        ' ShowDialog blocks the caller until a Hide ends the modal loop.
        Me.ShowDialog()
    End Sub

    Private Sub OnShouldHide(sender As Object, e As EventArgs)
        Me.Hide()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Hide()
    End Sub

End Class
End Namespace
