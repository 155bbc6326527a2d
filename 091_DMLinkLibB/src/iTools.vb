''' <summary>
''' Its one prompt method always returns False, without showing anything.
''' </summary>
Public Class iTools

    Public Function PromptToActivateTargetApp(Optional vPrompt As String = "") As Boolean
        Return False
    End Function

End Class
