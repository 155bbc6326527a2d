Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT
Partial Public Class ToCShapeFormatsBase

    ''' <summary>
    ''' Keeps the format of each line of the template's TOC body (its font, spacing and bullet) and
    ''' the body's indents, so the generated lines can be given them again.
    ''' </summary>
    Protected Sub LoadFromShape(vBody As PowerPoint.Shape, vTempTOCSlide As PowerPoint.Slide, vListAllPages As Boolean)
        ReadLineFormats(vBody)
        _indentMapping.ReadFromShape(vBody)
    End Sub

    ''' <summary>
    ''' The appendix's line formats; rBuffer gets the space between the body's bottom and the
    ''' appendix's top.
    ''' </summary>
    Protected Sub LoadFromShape(vAppendix As PowerPoint.Shape, vBody As PowerPoint.Shape, ByRef rBuffer As Integer)
        ReadLineFormats(vAppendix)
        _indentMapping.ReadFromShape(vAppendix)
        rBuffer = CInt(vAppendix.Top - (vBody.Top + vBody.Height))
    End Sub

    Private Sub ReadLineFormats(vShape As PowerPoint.Shape)
        Dim paragraphs = vShape.TextFrame.TextRange.Paragraphs()
        For i = 1 To paragraphs.Count
            Dim paragraph = vShape.TextFrame.TextRange.Paragraphs(i, 1)
            Dim lineFormat As New cLineFormatInfo
            With lineFormat.LineFormat
                .FontName = paragraph.Font.Name
                .FontSize = CInt(paragraph.Font.Size)
                .FontColor = paragraph.Font.Color.RGB
                .Bold = paragraph.Font.Bold = Microsoft.Office.Core.MsoTriState.msoTrue
                .Italic = paragraph.Font.Italic = Microsoft.Office.Core.MsoTriState.msoTrue
                .Underline = paragraph.Font.Underline = Microsoft.Office.Core.MsoTriState.msoTrue
                .SpaceBefore = paragraph.ParagraphFormat.SpaceBefore
                .SpaceAfter = paragraph.ParagraphFormat.SpaceAfter
                .LineSpacing = paragraph.ParagraphFormat.SpaceWithin
            End With
            _lineFormats(i) = lineFormat
            LineFormatsCollection.Add(lineFormat)
        Next
    End Sub

    ''' <summary>
    ''' Gives line vLine of vText the format kept for that line, or the last kept one past them.
    ''' </summary>
    Public Sub ApplyLineFormat(vText As PowerPoint.TextRange, vLine As Integer)
        If _lineFormats.Count = 0 Then Exit Sub
        Dim lineFormat = _lineFormats(If(IsFormatSaved(vLine), vLine, _lineFormats.Count)).LineFormat
        With vText
            .Font.Name = lineFormat.FontName
            .Font.Size = lineFormat.FontSize
            .Font.Color.RGB = lineFormat.FontColor
            .Font.Bold = If(lineFormat.Bold, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse)
            .Font.Italic = If(lineFormat.Italic, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse)
            .Font.Underline = If(lineFormat.Underline, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse)
            .ParagraphFormat.SpaceBefore = lineFormat.SpaceBefore
            .ParagraphFormat.SpaceAfter = lineFormat.SpaceAfter
            .ParagraphFormat.SpaceWithin = lineFormat.LineSpacing
        End With
    End Sub
End Class
End Namespace
