' Declares a menu class holding the main menu bar's name and a command-bar popup field.
Imports Office = Microsoft.Office.Core

Namespace DMPPTLib
Public Class iMenu
    Private Const gcMenuMainName As String = "Menu Bar"
    Private gPopup As Office.CommandBarPopup

End Class
End Namespace
