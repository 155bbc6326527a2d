' Groups a slide with its ID, its index and a source XML string.
Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT

	Public Class cSlideSrcInfo

		Public Slide As PowerPoint.Slide
		Public SlideID As Integer
		Public SlideIndex As Integer
		Public SrcXML As String

	End Class

End Namespace
