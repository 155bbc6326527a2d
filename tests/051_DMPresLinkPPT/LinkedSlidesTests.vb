Imports System.IO
Imports System.Windows.Forms
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The linked slides window's list (fPPTLinkedSlides, WPF: its engine mLinkedSlides is tested): a
''' slide inserted from a source presentation that keeps its link tags, with the add-in connected to
''' the stand-in PowerPoint as Office connects it.
''' </summary>
<Collection("PowerPoint")>
Public Class LinkedSlidesTests
    Inherits ConnectedPowerPoint

    Private ReadOnly _sourcePath As String = Path.Combine(Path.GetTempPath(), "LinkedSlidesSource" & Guid.NewGuid().ToString("N") & ".pptx")

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        File.Delete(_sourcePath)
    End Sub

    ''' <summary>
    ''' The source presentation, saved with one slide of that text; the first slide of the active
    ''' presentation is then inserted from it and tagged with its link, as a linked insertion does.
    ''' </summary>
    Private Function InsertLinkedSlide(text As String) As PowerPoint.Slide
        Dim source = _ppt.Presentations.Add()
        source.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank).Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 10, 300, 40).TextFrame.TextRange.Text = text
        source.SaveAs(_sourcePath)
        source.Close()
        Dim saved = _ppt.Presentations.Open(_sourcePath, MsoTriState.msoTrue, MsoTriState.msoFalse, MsoTriState.msoFalse)
        Dim sourceID = saved.Slides(1).SlideID
        saved.Close()

        _presentation.Slides.InsertFromFile(_sourcePath, 0, 1, 1)
        Dim linked = _presentation.Slides(1)
        linked.Tags.Add("SlideSourceFile", New DMVBLibB.iSrcFileLinkedSlide With {.FileName = Path.GetFileName(_sourcePath), .PathActive = Path.GetDirectoryName(_sourcePath)}.WriteXML("PresLink", "1"))
        linked.Tags.Add("SlideIDOfSource", CStr(sourceID))
        linked.Tags.Add("SlideIndexOfSource", "1")
        _presentation.Slides.Add(2, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Return linked
    End Function

    ''' <summary>
    ''' The window's list, its handle made as the window shows it (Mono keeps no selection before).
    ''' </summary>
    Private Shared Function NewList() As ListView
        Dim list As New ListView()
        list.CreateControl()
        Return list
    End Function

    Private Sub ChangeSource(change As Action(Of PowerPoint.Presentation))
        Dim source = _ppt.Presentations.Open(_sourcePath)
        change(source)
        source.Save()
        source.Close()
    End Sub

    <Fact>
    Public Sub ASlideLinkedFromASourcePresentationIsListedWithItsSourceAndUpdatedFromItAfterTheSourceSlideChanged()
        InsertLinkedSlide("Revenue 2024")
        Dim list = NewList()
        mLinkedSlides.DM0025GetLinkedSlides(_presentation, list, True)

        Dim row = Assert.Single(list.Items.Cast(Of ListViewItem)())
        Assert.EndsWith(Path.GetFileName(_sourcePath), row.SubItems(mPublicVariables.plLink).Text)
        Assert.Equal("1", row.Text)

        ChangeSource(Sub(source) source.Slides(1).Shapes(1).TextFrame.TextRange.Text = "Revenue 2025")
        row.Selected = True
        Assert.True(mLinkedSlides.OutOfDate(list))
        Dim sheetCanvasName As String = Nothing
        mLinkedSlides.UpdateLinkedSlides(list, sheetCanvasName, True)

        Assert.Equal(2, _presentation.Slides.Count)
        Dim updated = _presentation.Slides(1)
        Assert.Equal("Revenue 2025", updated.Shapes(1).TextFrame.TextRange.Text)
        Assert.Same(updated, row.Tag)
        mLinkedSlides.DM0025GetLinkedSlides(_presentation, list, False)
        Assert.EndsWith(Path.GetFileName(_sourcePath), Assert.Single(list.Items.Cast(Of ListViewItem)()).SubItems(mPublicVariables.plLink).Text)
    End Sub

    <Fact>
    Public Sub ASlideWhoseSourceSlideIsGoneIsListedAsDeletedIsNotUpdatedAndCanBeUnlinked()
        Dim linked = InsertLinkedSlide("Revenue 2024")
        ChangeSource(Sub(source) source.Slides(1).Delete())
        Dim list = NewList()
        mLinkedSlides.DM0025GetLinkedSlides(_presentation, list, True)

        Dim row = Assert.Single(list.Items.Cast(Of ListViewItem)())
        Assert.Equal("<Deleted>", row.SubItems(mPublicVariables.plLinkedSlideName).Text)
        row.Selected = True
        Assert.False(mLinkedSlides.OutOfDate(list))
        Dim sheetCanvasName As String = Nothing
        mLinkedSlides.UpdateLinkedSlides(list, sheetCanvasName, True)
        Assert.Same(linked, _presentation.Slides(1))

        mLinkedSlides.UnlinkPPTSlides(list)
        Assert.Empty(list.Items)
        Assert.Equal("", linked.Tags("SlideSourceFile"))
        mLinkedSlides.DM0025GetLinkedSlides(_presentation, list, False)
        Assert.Empty(list.Items)
    End Sub

End Class
