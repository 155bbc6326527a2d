Namespace DMPresLinkPPT
Partial Public Class cXLEventMgr

    ''' <summary>
    ''' Gives Excel back the event setting kept in gEvents and lets go of it, once.
    ''' </summary>
    Private Sub Restore()
        If haveReleasedAppRef OrElse gApp Is Nothing Then Exit Sub
        gApp.EnableEvents = gEvents
        gActive = False
        gApp = Nothing
        haveReleasedAppRef = True
    End Sub
End Class
End Namespace
