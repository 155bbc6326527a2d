Public Class iEnum
    'enumerations
#Region "Public types, constants, and enums"
    'don't put these back .........
    ' "User”, “Administrator”, “RalroMex”
    Public Enum ConstAccessLevel
        UserLevel = 0   '"User"
        AdminLevel = 1   '"Administrator"
        DMLevel = 2  '"RalroMex"
        [Public] = UserLevel   'open to every user
    End Enum

    Public Enum dmTrueFalseUninit
        dmTrueFalseUnint_True = True
        dmTrueFalseUnint_Uninit = 0
        dmTrueFalseUnint_False = 1
    End Enum

    ''' <summary>
    ''' What was done about a source file that another open file stood in for.
    ''' </summary>
    Public Enum dmFileLevelConflictType
        ctNone = 0
        ctKeepOriginalFile = 1
        ctChangeToOpenFile = 2
    End Enum
#End Region
End Class
