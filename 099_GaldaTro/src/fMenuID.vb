''' <summary>
''' Layout and event wiring are in the designer half of this partial class; this half holds the
''' selection state.
''' </summary>
Friend Class fMenuID
	
	'####################################################################################################
	'PURPOSE: to provide the user a dialog to select a menu/ToolBar ID.
	'####################################################################################################
	Public ButtonOnly As Boolean
	Public MenuID As String
	Private gNodeCount As Integer
	Const gcPopupNodeKeyPrefix As String = "Node "
	Const gcBtnNodeKeyPrefix As String = "BtnNode "

	''' <summary>
	''' Shows the ID chosen so far.
	''' </summary>
	Private Sub fMenuID_Load(sender As Object, e As EventArgs)
		lblButtonID.Text = MenuID
	End Sub

	Private Sub btnOK_Click(sender As Object, e As EventArgs)
		DialogResult = System.Windows.Forms.DialogResult.OK
		Close()
	End Sub

	''' <summary>
	''' Leaves without an ID.
	''' </summary>
	Private Sub btnCancel_Click(sender As Object, e As EventArgs)
		MenuID = ""
		DialogResult = System.Windows.Forms.DialogResult.Cancel
		Close()
	End Sub

	''' <summary>
	''' Lets menus (popups) as well as buttons be chosen.
	''' </summary>
	Private Sub btnLoadOtherToolbars_Click(sender As Object, e As EventArgs)
		ButtonOnly = False
	End Sub
	
End Class
