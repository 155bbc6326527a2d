Imports System.Windows.Controls

Imports DMUtilities.DMConstants
Imports EvtaTra.UIControls.VBCompatibleControls
'06.24.10: (PRB:53357):-Create a window to replicate MsgBox if call was made from DM else use the regular MsgBox command

Partial Public Class fBatchPrompter
    Inherits CompatibleWindow

    Public bYes As Boolean
    Public bNo As Boolean


    ''' <summary>
    ''' By default the answer applies to all items this time but not in future, and Cancel is
    ''' enabled.
    ''' </summary>
    Public Sub New(Optional ByVal vDefaultApplyAllThisTime As Boolean = True, Optional ByVal vDefaultApplyAllFuture As Boolean = False, Optional ByVal vEnableCancel As Boolean = True)
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()


        ' Runs after InitializeComponent, so the named controls already exist.
        Me.Init(vDefaultApplyAllThisTime, vDefaultApplyAllFuture, vEnableCancel)
    End Sub


    ''' <summary>
    ''' Whether the answer applies to all this time and in future, and whether Cancel is offered.
    ''' </summary>
    Private Sub Init(ByVal vDefaultApplyAllThisTime As Boolean, ByVal vDefaultApplyAllFuture As Boolean, ByVal vEnableCancel As Boolean)
        QAchkboxThisTime.IsChecked = vDefaultApplyAllThisTime
        QAchkboxFuture.IsChecked = vDefaultApplyAllFuture
        QAbtnCancel.IsEnabled = vEnableCancel
    End Sub

    Public ReadOnly Property ApplyAllThisTime As Boolean
        Get
            Return QAchkboxThisTime.IsChecked.GetValueOrDefault()
        End Get
    End Property

    Public ReadOnly Property ApplyAllFuture As Boolean
        Get
            Return QAchkboxFuture.IsChecked.GetValueOrDefault()
        End Get
    End Property

    Private Sub QAbtnYes_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        bYes = True
        Close()
    End Sub

    Private Sub QAbtnNo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        bNo = True
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Cancelled = True
        Close()
    End Sub
End Class
