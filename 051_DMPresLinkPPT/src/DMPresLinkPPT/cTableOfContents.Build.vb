Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT
Partial Public Class cTableOfContents

    ''' <summary>
    ''' Fills the new-style TOC slide: one line per titled slide after it, its title and its number.
    ''' </summary>
    Private Sub NewTOC(vFoundExisting As Boolean)
        BuildTOC(_tableOfContentSlide)
    End Sub

    ''' <summary>
    ''' Fills the old-style TOC slide with the options the user picks in the TOC window; of those,
    ''' only the page numbers have logic in any file.
    ''' </summary>
    Private Sub OldTOC(vTableOfContentSlide As PowerPoint.Slide)
        Dim form As New fTableOfContent(New IntPtr(HostApp.HWND))
        form.ShowDialog()
        If form.Cancel Then Exit Sub
        BuildTOC(vTableOfContentSlide, form.PageNumbersInTOC)
    End Sub

    Private Sub BuildTOC(vTableOfContentSlide As PowerPoint.Slide, Optional vPageNumbers As Boolean = True)
        If vTableOfContentSlide Is Nothing Then Exit Sub
        Dim body = TOCBodyShape(vTableOfContentSlide)
        If body Is Nothing Then Exit Sub

        If _bodyFormats Is Nothing Then _bodyFormats = New BodyFormats(body, vTableOfContentSlide, False)

        Dim lines As New List(Of String)
        For Each slide As PowerPoint.Slide In _presentation.Slides
            If slide.SlideIndex <= vTableOfContentSlide.SlideIndex Then Continue For
            Dim title = oDMPPTLib.iSlide.SlideTitle(slide)
            If title <> "" Then lines.Add(If(vPageNumbers, title & vbTab & slide.SlideNumber, title))
        Next

        Dim text = body.TextFrame.TextRange
        text.Text = String.Join(vbCr, lines)
        For i = 1 To lines.Count
            _bodyFormats.ApplyLineFormat(text.Paragraphs(i, 1), i)
        Next
        _bodyFormats.ReApplyIndentsForOffice07AndAbove(body)
        _tocBodySpaceUsed = lines.Count
    End Sub

    ''' <summary>
    ''' The slide's body: its first text placeholder that is not its title.
    ''' </summary>
    Private Shared Function TOCBodyShape(vSlide As PowerPoint.Slide) As PowerPoint.Shape
        Dim title = oDMPPTLib.iSlide.SlideTitleShape(vSlide)
        For Each shape As PowerPoint.Shape In vSlide.Shapes
            If shape IsNot title AndAlso shape.HasTextFrame = Microsoft.Office.Core.MsoTriState.msoTrue Then Return shape
        Next
        Return Nothing
    End Function
End Class
End Namespace
