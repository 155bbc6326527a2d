' A dialog window that records whether it was dismissed with OK or Cancel and links two combo
' boxes. Choosing a primary item refills the details combo from the matching entry of
' gCulledDetailList, shows that entry's first detail, and then calls UpdateName.
Imports System.Windows.Controls
Imports Microsoft.Office.Interop.PowerPoint
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.LanguageExtensions
Namespace DMPresLinkPPT
Partial Public Class fPPTPickTag
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow

    Public Pres As Microsoft.Office.Interop.PowerPoint.Presentation
    ''' <summary>
    ''' Set just before the window closes, so callers read it after the dialog ends.
    ''' </summary>
    Public Cancelled As Boolean

    Private gLMVar As Object
    Private gCulledDetailList As Object

    Public Sub New(parentHWnd As IntPtr)
        MyBase.New(parentHWnd)
        Me.InitializeComponent()

        MyBase.Caption = "Rename Shape(s)"

    End Sub


    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        Cancelled = False
        Me.Close()
    End Sub
    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        Cancelled = True
        Me.Close()
    End Sub

    Private Sub QAcmbPrimary_Change() Handles QAcmbPrimary.SelectionChanged
        ' The item data is one-based, so item data 3 selects entry 2 of gCulledDetailList.
        gLMVar = CInt(Me.QAcmbPrimary.NGetItemData(Me.QAcmbPrimary.Text)) - 1
        Me.QAcmbDetails.Clear()
        Me.QAcmbDetails.Text = ""
        If (gCulledDetailList(gLMVar) IsNot Nothing) Then

            For i As System.Int32 = 0 To gCulledDetailList(gLMVar).Count() - 1
                Me.QAcmbDetails.Add(gCulledDetailList(gLMVar)(i))
            Next
        End If
        ' An entry that is Nothing or empty leaves the details text blank.
        Me.QAcmbDetails.SelectedItem = Nothing
        If (gCulledDetailList(gLMVar) IsNot Nothing) AndAlso gCulledDetailList(gLMVar).Count() > 0 Then
            Me.QAcmbDetails.Text = gCulledDetailList(gLMVar)(0)
        End If
        UpdateName()

    End Sub



End Class
End Namespace
