''' <summary>
''' Exception for a failed Atlas setting read or write; its message prefixes fixed text and, given
''' an inner exception, appends that exception's message after a period.
''' </summary>
Public NotInheritable Class SettingAccessException
    Inherits Exception

    Private Const UnableToGetOrSetSettingErrorMessage As String = "Unable to get or set the following Atlas Setting: "

    Public Sub New()

    End Sub

    Public Sub New(message As String)
        MyBase.New(UnableToGetOrSetSettingErrorMessage + message)

    End Sub

    Public Sub New(message As String, inner As Exception)
        MyBase.New(UnableToGetOrSetSettingErrorMessage + message + ". " + inner.Message, inner)
    End Sub

End Class
