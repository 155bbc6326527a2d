' Contract that hands callers the active PowerPoint slide as an interop Slide object.
Imports Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT
Public Interface IGetActiveSlide

    Function GetActiveSlide() As Slide


End Interface
End Namespace
