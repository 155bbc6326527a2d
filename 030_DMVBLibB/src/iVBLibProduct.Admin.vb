Partial Public Class iVBLibProduct

    ''' <summary>
    ''' Whether the user works at the administrator's access level (or above), as the access level
    ''' setting holds it.
    ''' </summary>
    Public ReadOnly Property Admin As Boolean
        Get
            Return SettingTools.AccessLevel >= mdlDMEnum.xAccessLevel.Admin
        End Get
    End Property

End Class
