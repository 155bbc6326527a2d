''' <summary>
''' Holds the setting name for activating the target application on export, and a contract for
''' reading and writing the exception colour and its enabled flag.
''' </summary>
Friend Module mSettings
    Public Const dmRegActivateTargetAppOnExport = "ActivateTargetAppOnExport"
End Module

Public Interface IExceptionColorSettings
    Function GetExceptionColor() As Integer
    Function GetLocalDefaultColor() As String
    Sub SetExceptionColor(vVal As Integer)
    Function GetExceptionColorEnabled() As Boolean
    Function GetLocalDefaultEnabled() As Boolean
    Sub SetExceptionColorEnabled(vVal As Boolean)

End Interface
