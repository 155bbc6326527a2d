' Shared message text for routines that need a row or column style, or a toggle, passed in.
Namespace VbaForms
Public Module UserSettingsConst
    Public Const RowColumnStyleNotPassedMessage As String = "No row/column style was passed into this function."
    Public Const RowColumnStyleOrToggleNotPassedMessage As String = "No row/column style and/or toggle was passed into this function."
End Module
End Namespace
