' Table properties dialog, prepared by Init in the constructor. When the blank-rows box is ticked,
' OK requires the top and bottom row choices to differ. If they match, it shows a message and puts
' focus back on the bottom choice; otherwise it saves through SaveTableProps and hides. Cancel
' hides without saving.
Imports System.Windows.Controls
Imports EvtaTra.UIControls
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Extensions


Partial Public Class fTableProp
    Inherits CompatibleWindow

#Region "Data"

    Private gTables As Collection

#End Region

#Region "Constructor"
    Public Sub New(ByVal vOwnerHandler As IntPtr)
        MyBase.New(vOwnerHandler)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Call Init()
    End Sub
#End Region

#Region "Control Event Handlers"
    Private Sub QAbtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QAbtnOK.Click
        If QAchkboxStetBlankRows.IsChecked Then
            If QAcmbRowsTop.SelectedIndex = QAcmbRowsBottom.SelectedIndex Then
                System.Windows.Forms.MessageBox.Show(GetLocalResourceString(4716))
                QAcmbRowsBottom.Focus()
                Exit Sub
            End If
        End If

        Call SaveTableProps()
        ' Hides rather than closes, so the same window instance can be shown again.
        Hide()
    End Sub

    Private Sub QAbtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QAbtnCancel.Click
        Hide()
    End Sub
#End Region

End Class
