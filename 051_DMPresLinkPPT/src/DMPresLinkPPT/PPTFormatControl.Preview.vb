Namespace DMPresLinkPPT
Partial Public Class PPTFormatControl

    ''' <summary>
    ''' The preview shows the picked standard format's image; until one is picked it is empty.
    ''' </summary>
    Private Sub UpdateFormatPreview()
        imgFormat.Image = Nothing
    End Sub
End Class
End Namespace
