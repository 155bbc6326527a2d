' Reads a slide's title by finding the first title or centred-title placeholder among its shapes
' and returning its trimmed text.
Imports DMPPTLib
Imports System.Runtime.CompilerServices

Namespace DMPPTLib
Partial Public Class iSlide

    <DebuggerStepThrough()> _
    Public Function SlideTitle( _
    ByVal vSlide As Microsoft.Office.Interop.PowerPoint.Slide) As String
        ' Any failure gives an empty string, including a slide with no title shape, where
        ' TextFrame is read on Nothing.
        Try
            SlideTitle = SlideTitleShape(vSlide, Nothing).TextFrame.TextRange.TrimText.Text
        Catch
            SlideTitle = String.Empty
        End Try
    End Function


    ''' <summary>
    ''' The slide's title placeholder (a title or a centred title), Nothing when it has none;
    ''' rIndex gets its position among the slide's shapes.
    ''' </summary>
    Public Function SlideTitleShape(ByVal vSlide As Microsoft.Office.Interop.PowerPoint.Slide, Optional ByRef rIndex As Object = Nothing) As Microsoft.Office.Interop.PowerPoint.Shape
        ' Counts from 1, as Shapes does, so a title that is the third shape sets rIndex to 3;
        ' rIndex stays unchanged when nothing matches.
        Dim index As Integer = 0
        For Each lShape As Microsoft.Office.Interop.PowerPoint.Shape In vSlide.Shapes
            index += 1
            ' AndAlso skips reading PlaceholderFormat for shapes that are not placeholders.
            If lShape.Type = Microsoft.Office.Core.MsoShapeType.msoPlaceholder AndAlso
               (lShape.PlaceholderFormat.Type = Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderTitle OrElse
                lShape.PlaceholderFormat.Type = Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderCenterTitle) Then
                rIndex = index
                Return lShape
            End If
        Next
        Return Nothing
    End Function
End Class
End Namespace
