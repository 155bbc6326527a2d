' Returns the slide that is active in the host application's current presentation, through the
' IGetActiveSlide interface.
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
Public Class GGetActiveSlide
    Implements IGetActiveSlide

    Public Function GetActiveSlide() As PowerPoint.Slide Implements IGetActiveSlide.GetActiveSlide
        Return DMPPTLib.iPres.ActiveSlide(mDOM.HostApp.ActivePresentation)
    End Function
End Class
End Namespace
