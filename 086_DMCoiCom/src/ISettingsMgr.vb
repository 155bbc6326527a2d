''' <summary>
''' Contract for reading and writing named settings, with reads returned through a ByRef argument.
''' </summary>
Public Interface ISettingsMgr

    Sub GetSetting(vName As String, ByRef rValue As Object)
    Sub SetSetting(vName As String, vValue As Object)

End Interface
