Imports EvtaTra.UIControls.VBCompatibleControls

Namespace DMPresLinkPPT
Public Class fPPTNewTemplate
    Inherits CompatibleWindow

#Region "Win/Mac Compatibility"
    ''' <summary>
    ''' Placeholder searched for in the current full name whenever the typed name changes.
    ''' </summary>
    Private Const gcDummyName = "TYPE NAME HERE"
#End Region

#Region "Public variables"
    Public Cancelled As Boolean
#End Region

    Public Sub New(ByVal parentHWnd As IntPtr)
        MyBase.New(parentHWnd)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Caption = "New Template Folder"

    End Sub

#Region "Controls"

#Region "Private Sub QAbtnCancel_Click()"
    'Used to be CancelButton_Click
    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        Cancelled = True
        Hide()
    End Sub
#End Region

#Region "Private Sub QAbtnOK_Click()"
    'Used to be OKButton_Click
    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click

        Cancelled = False
        Hide()

    End Sub
#End Region

#Region "Private Sub QAtxtName_Change()"
    'used to be txtName_Change
    Private Sub QAtxtName_Change() Handles QAtxtName.TextChanged

        ' The current full name must contain the placeholder, else InStrRev gives 0 and Left(-1)
        ' throws. Example: "Plans\TYPE NAME HERE" with "Q3" typed gives "Plans\Q3".
        QAtxtNewFullName.Text = Strings.Left(QAtxtCurFullName.Text, InStrRev(QAtxtCurFullName.Text, gcDummyName) - 1) + QAtxtName.Text

    End Sub
#End Region

#End Region

End Class
End Namespace
