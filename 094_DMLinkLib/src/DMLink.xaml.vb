Imports UserControl = System.Windows.Controls.UserControl
''' <summary>
''' The link library's prompts.
''' </summary>
Public Class iTools

    ''' <summary>
    ''' Asks, over the window vParentHandle, whether to switch to the application an item was just
    ''' exported to; vPrompt says what was done. True when the user answers Yes.
    ''' </summary>
    Public Function PromptToActivateTargetApp(ByVal vParentHandle As IntPtr, ByVal vPrompt As String) As Boolean
        Dim vForm As New fExportPromptActivation(vParentHandle)
        vForm.lblIntro.Text = vPrompt
        vForm.ShowDialog()
        Return vForm.bYes
    End Function

End Class
