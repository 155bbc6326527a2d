Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Partial Public Class iGlobal

    ''' <summary>
    ''' Called by the task pane's linked slide details: "RalroMexPowerPoint.LinkedSlides". The linked
    ''' slides window on the active presentation.
    ''' </summary>
    Public Sub LinkedSlides()
        Try
            Dim form As New fPPTLinkedSlides(New IntPtr(HostApp.HWND), HostApp.ActivePresentation)
            form.ShowDialog()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

End Class
End Namespace
