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

End Class
