''' <summary>
''' Holds the public caption text for the toolbar; nothing else lives here.
''' </summary>
Module mMenus
	Public Const ToolbarCaption As String = "Spreadsheet Tools"
End Module
