' Lets the user set the rotation and flip of one link object. The constructor stores the object,
' fills the combo box with the four rotation values from ListIdxToDegrees and selects the entry
' DegreesToListIdx gives for the current rotation; Apply writes the chosen rotation and flip back
' to the object without closing the window.
Imports System.ComponentModel
Imports DMLinkLib_NET
Imports EvtaTra.Controls.FlipTransformer
Imports EvtaTra.UIControls.VBCompatibleControls
Imports System.Windows.Controls

Partial Public Class fShapeFlip
	Inherits CompatibleWindow


#Region "Data"

	Private ReadOnly gLinkObject As cLinkObject

#End Region

#Region "Life Cycle Events"

    Public Sub New(ByVal vOwnerHandler As IntPtr, ByVal vLinkObject As cLinkObject)
        MyBase.New(vOwnerHandler)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        gLinkObject = vLinkObject
        AddRotationsToComboBox()
        ' Runs only after gLinkObject is set and the combo box is filled, so the index it selects
        ' points at an existing entry.
        QAcmbMain.SelectedIndex = DegreesToListIdx(gLinkObject.RotationDegrees)
    End Sub

    Private Sub AddRotationsToComboBox()
        Dim vLstIdx As Integer
        For vLstIdx = 0 To 3 'start at zero because we are adding to the combo box
            QAcmbMain.Items.Add(ListIdxToDegrees(vLstIdx))
        Next
    End Sub

#End Region

#Region "Control Event Handlers"

    Private Sub QAbtnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QAbtnApply.Click
        gLinkObject.RotationDegrees = ListIdxToDegrees(QAcmbMain.SelectedIndex)
        gLinkObject.IsFlip = ChkBox2Bool(gLinkObject.Flip2Chkbox)
    End Sub

    Private Sub QAbtnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QAbtnClose.Click
        Me.Close()
    End Sub
#End Region

End Class
