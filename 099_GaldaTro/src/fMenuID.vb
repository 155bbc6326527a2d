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
	
End Class
