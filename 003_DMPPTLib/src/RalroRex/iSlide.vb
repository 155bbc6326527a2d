Imports System.Runtime.CompilerServices

Namespace RalroRex
Partial Public Class iSlide

    <DebuggerStepThrough()> _
    Public Function SlideTitle( _
    ByVal vSlide As Microsoft.Office.Interop.PowerPoint.Slide) As String
        Try
            ' Any failure, including a slide with no title shape, yields an empty title.
            SlideTitle = SlideTitleShape(vSlide, Nothing).TextFrame.TextRange.TrimText.Text
        Catch
            SlideTitle = String.Empty
        End Try
    End Function

End Class
End Namespace
