Namespace DMPresLinkPPT
Partial Class fPPTLinkedSlides

    ''' <summary>
    ''' The window's own colours are in no file of this checkout: it keeps the system's, beside the
    ''' red of the rows whose source slide is deleted (WindowInit).
    ''' </summary>
    Private Sub UpdateGUIColors()
    End Sub

End Class
End Namespace
