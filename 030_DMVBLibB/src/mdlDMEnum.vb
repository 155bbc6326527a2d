''' <summary>
''' The access levels that the settings store as encrypted tokens; the same values as
''' iEnum.ConstAccessLevel.
''' </summary>
Public Module mdlDMEnum
    Public Enum xAccessLevel
        User = iEnum.ConstAccessLevel.UserLevel
        Admin = iEnum.ConstAccessLevel.AdminLevel
        DM = iEnum.ConstAccessLevel.DMLevel
    End Enum
End Module
