' Builds or refreshes a table-of-contents slide in the active PowerPoint presentation.
' GenerateTableOfContents runs a fixed sequence: it checks start-up, scans the slides for TOC
' tags, then inserts or replaces the TOC slide from the template's standard slides file. Next it
' closes any presentation opened along the way and generates with the new-style or old-style
' routine. Instance fields carry state between these steps: the chosen slide, whether new style
' applies, and whether an old slide was replaced. The body and appendix format properties return
' Nothing until their format objects are set.
Imports Microsoft.Office.Interop

Imports DMXLLibB = DMXLLibB_NET.mXLLibB
Namespace DMPresLinkPPT
Partial Public Class cTableOfContents
    Dim _presentation As PowerPoint.Presentation
    Dim _startPresentationCount As Int32
    Dim _tableOfContentSlide As PowerPoint.Slide
    Dim _foundExistingTableOfContentSlide As Boolean
    Dim _useNewTableOfContents As Boolean
    Dim _updateOldTocToNew As Boolean
    Dim _tocBodySpaceUsed As Integer
    Dim _tocAppendixSpaceUsed As Integer

    Dim _bodyFormats As BodyFormats
    Dim _appendixFormats As AppendixFormats

    Private ReadOnly Property BodyLineFormats As Collection
        Get
            If _bodyFormats Is Nothing Then
                Return Nothing
            End If

            Return _bodyFormats.LineFormatsCollection
        End Get
    End Property
    Private ReadOnly Property AppendixLineFormats As Collection
        Get
            If _appendixFormats Is Nothing Then
                Return Nothing
            End If

            Return _appendixFormats.LineFormatsCollection
        End Get
    End Property
    Private ReadOnly Property lBodyIndents As Object
        Get
            If _bodyFormats Is Nothing Then
                Return Nothing
            End If

            Return _bodyFormats.Indents
        End Get
    End Property
    Private ReadOnly Property lAppendixIndents As Object
        Get
            If _appendixFormats Is Nothing Then
                Return Nothing
            End If

            Return _appendixFormats.Indents
        End Get
    End Property
    ''' <summary>
    ''' The order matters. PrepareTableOfContentSlide branches on the slide and flag that
    ''' CheckForNewTOCTags sets. NewTOC is told True only when a NewTOC-tagged slide already
    ''' existed, not when one was inserted or swapped in.
    ''' </summary>
    Public Sub GenerateTableOfContents()
        If Not PrepareForGenerating() Then
            Exit Sub
        End If

        CheckForNewTOCTags()

        PrepareTableOfContentSlide()

        CloseExtraPresentation()

        If _useNewTableOfContents Then
            NewTOC(_foundExistingTableOfContentSlide)
        Else
            OldTOC(_tableOfContentSlide)
        End If

        If _updateOldTocToNew Then
            DMVBLibB.iScreen.DMMsgBox("", "Quillmark has updated the existing TOC to a new style TOC found in the template. The old TOC slide has been moved to the end of the presentation.", MsgBoxStyle.OkOnly, dmPlainCaption(), Nothing, 0UI)
        End If

        CleanUp()
    End Sub

    Private Sub CloseExtraPresentation()
        ' Closes only the most recently opened presentation, and only one, when the count has
        ' grown past the baseline recorded in PrepareForGenerating.
        If HostApp.Presentations.Count > _startPresentationCount Then
            HostApp.Presentations.Item(HostApp.Presentations.Count).Close()
        End If
    End Sub

    Private Function PrepareForGenerating() As Boolean
        Dim lNotification = mPPTDLL.Begin(True)
        ' Any positive code aborts with a message built by LocateResultMsg. Zero or negative codes
        ' continue.
        If lNotification > 0 Then
            DMVBLibB.iScreen.DMMsgBox("", LocateResultMsg(lNotification, 0, False, "", "", False, "", -1, False, False, False, "", False) & ".", MsgBoxStyle.OkOnly, dmPlainCaption(), Nothing, 0UI)
            CleanUp()
            Return False
        End If

        _presentation = HostApp.ActivePresentation
        If _presentation Is Nothing Then
            CleanUp()
            Return False
        End If

        ' The baseline is taken before EnsureTemplateLoaded, so a presentation opened while
        ' loading the template counts as extra and is closed later.
        _startPresentationCount = HostApp.Presentations.Count

        EnsureTemplateLoaded(False, False)

        Return True
    End Function

    Private Sub CheckForNewTOCTags()
        ' The first old-tagged slide is kept, but any NewTOC-tagged slide overrides it and stops
        ' the scan. For example, with TOC on slide 3 and NewTOC on slide 5, slide 5 is chosen.
        For Each slide In _presentation.Slides
            If SlideHasOldTocTag(slide) AndAlso _tableOfContentSlide Is Nothing Then
                _tableOfContentSlide = slide
            End If
            If SlideHasNewTocTag(slide) Then
                _tableOfContentSlide = slide
                _foundExistingTableOfContentSlide = True
                _useNewTableOfContents = True
                Exit For
            End If
        Next
    End Sub

    Private Sub PrepareTableOfContentSlide()
        Dim tocId = Template.TOCIdx

        If _tableOfContentSlide Is Nothing Then
            'No Toc exists yet. Let's insert one
            TryInsertNewTocSlide(tocId)
        Else
            'An old Toc exists. Let's attempt to replace
            TryReplaceOldTocCSlideWithNew(tocId)
        End If
    End Sub

    Private Sub TryInsertNewTocSlide(ByVal tocId As Integer)
        ' A non-positive index means the template has no TOC slide, so _tableOfContentSlide stays
        ' Nothing.
        If tocId <= 0 Then
            'No Toc Slide exists, cannot proceed
            Exit Sub
        End If

        Dim presCount = HostApp.Presentations.Count
        Dim result As Integer
        ' Inserts only slide tocId of the standard slides file after slide 1, so a success lands
        ' at index 2. Inserting may open that file as a presentation, which is closed next.
        result = _presentation.Slides.InsertFromFile(Template.SlidesPOTFullName, 1, tocId, tocId)
        With HostApp
            If .Presentations.Count > presCount Then .Presentations.Item(.Presentations.Count).Close()
        End With

        If result <= 0 Then
            'Insert failed
            Exit Sub
        End If

        _tableOfContentSlide = _presentation.Slides(2)
        If SlideHasNewTocTag(_tableOfContentSlide) Then
            _useNewTableOfContents = True
            Exit Sub
        End If
        ' A template TOC slide without the NewTOC tag gets the old "TOC" tag, so later runs find
        ' it in CheckForNewTOCTags.
        _tableOfContentSlide.Tags.Add("TOC", "true")

    End Sub


    Private Sub TryReplaceOldTocCSlideWithNew(ByVal tocId As Integer)
        ' An existing new-style slide is kept as is.
        If _useNewTableOfContents OrElse tocId <= 0 Then
            'A new toc slide already exists - or no TOC Slide exists, cannot proceed 
            Exit Sub
        End If

        Dim presCount = HostApp.Presentations.Count
        Dim result As Integer
        result = _presentation.Slides.InsertFromFile(Template.SlidesPOTFullName, 1, tocId, tocId)
        With HostApp
            If .Presentations.Count > presCount Then .Presentations.Item(.Presentations.Count).Close()
        End With

        If result <= 0 Then
            'Insert failed
            Exit Sub
        End If

        Dim newTocSlide As PowerPoint.Slide = _presentation.Slides(2)
        If SlideHasNewTocTag(newTocSlide) Then
            'Place warning bar on old slide
            Dim tmpShape As PowerPoint.Shape = _tableOfContentSlide.Shapes.AddLine(1, 1, _presentation.PageSetup.SlideWidth, _presentation.PageSetup.SlideHeight)
            tmpShape.Line.Weight = 2
            tmpShape.Line.ForeColor.RGB = RGB(255, 0, 0)

            'Cut old slide, Paste at end of presentation
            _tableOfContentSlide.Cut()
            ' Pasting at Count + 1 appends the cut slide after the last one.
            _presentation.Slides.Paste(_presentation.Slides.Count + 1)
            _tableOfContentSlide = newTocSlide
            _useNewTableOfContents = True
            _updateOldTocToNew = True
        Else
            'New Slide isn't a TOC. Delete inserted slide
            newTocSlide.Delete()
        End If

    End Sub
    Private Function SlideHasNewTocTag(ByVal slide As PowerPoint.Slide)
        ' A tag counts only when it is both non-Nothing and non-empty.
        Return Not slide.Tags("NewTOC") Is Nothing AndAlso Not slide.Tags("NewTOC") = ""
    End Function
    Private Function SlideHasOldTocTag(ByVal slide As PowerPoint.Slide)
        Return Not slide.Tags("TOC") Is Nothing AndAlso Not slide.Tags("TOC") = ""
    End Function

    ''' <summary>
    ''' Runs on both early exits of PrepareForGenerating and at the end of generation.
    ''' </summary>
    Private Sub CleanUp()
        ReleaseOpenXL()
        mPPTDLL.CloseHiddenStandardContentPresentations()
    End Sub
End Class
End Namespace
