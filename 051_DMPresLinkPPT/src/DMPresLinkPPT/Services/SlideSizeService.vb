' Reports the active presentation's slide height and width in inches, dividing the point sizes
' from PageSetup by the library's points-per-inch value.
Imports DMInterfaces.Pitchly
Imports DMPPTLib
Namespace DMPresLinkPPT.Services
    Public Class SlideSizeService
        Implements ISlideSizeService

        Public Function GetSlideHeight() As Double Implements ISlideSizeService.GetSlideHeight
            ' Uses whichever presentation is active at the moment of the call.
            Return HostApp.ActivePresentation.PageSetup.SlideHeight / oDMVBLib.iStdUnits.PointsPerInch
        End Function

        Public Function GetSlideWidth() As Double Implements ISlideSizeService.GetSlideWidth
            Return HostApp.ActivePresentation.PageSetup.SlideWidth / oDMVBLib.iStdUnits.PointsPerInch
        End Function

    End Class
End Namespace
