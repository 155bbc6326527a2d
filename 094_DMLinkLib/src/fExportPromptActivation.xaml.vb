' Yes/No prompt owned by a native parent handle. After it closes, the caller reads bYes, which is
' True only when Yes was clicked.
Imports System.Windows.Controls
Imports EvtaTra.UIControls.VBCompatibleControls
Partial Public Class fExportPromptActivation
    Inherits CompatibleWindow

    Public bYes As Boolean


    Public Sub New(ByVal vParentHandle As System.IntPtr)
        MyBase.New(vParentHandle)
        Me.InitializeComponent()
    End Sub


    Private Sub QAbtnYes_Click() Handles QAbtnYes.Click
        bYes = True
        Me.Close()
    End Sub

    Private Sub QAbtnNo_Click() Handles QAbtnNo.Click
        bYes = False
        Me.Close()
    End Sub

End Class
