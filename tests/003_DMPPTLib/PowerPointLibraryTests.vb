Imports System.IO
Imports DMPPTLib
Imports Microsoft.Office.Core
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The PowerPoint library connected to PowerPoint (the stand-in): its safe calls, the restorers
''' that put the user's selection back after the library's work, and opening presentations.
''' </summary>
Public Class PowerPointLibraryTests
    Private ReadOnly _app As New PowerPoint.Application()
    Private ReadOnly _pres As PowerPoint.Presentation

    Public Sub New()
        ' Init must answer True before the library's calls are used. Because xUnit builds a new
        ' instance for each test, every test starts with its own application and a fresh
        ' presentation.
        Assert.True(New iPPTLibPublic().Init(_app))
        _pres = _app.Presentations.Add()
        ' Slides.Add(i, ...) inserts at index i, so slide i ends up holding the textbox named Box
        ' plus i, at 10,10 and 100 by 20 points.
        For i = 1 To 3
            _pres.Slides.Add(i, PowerPoint.PpSlideLayout.ppLayoutBlank).Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 10, 100, 20).Name = "Box" & i
        Next
    End Sub

    <Fact>
    Public Sub TheSafeCallsAnswerNothingInsteadOfFailing()
        ' Nothing is selected yet, so these calls must return Nothing rather than raise an error.
        Assert.Null(SafePPTCalls.TryGetSelectedShapeRange())
        Assert.Null(SafePPTCalls.TryGetFirstSelectedShape())

        Dim box = _pres.Slides(2).Shapes("Box2")
        box.Select()
        Assert.Equal("Box2", SafePPTCalls.TryGetFirstSelectedShape().Name)
        Assert.Equal(2, SafePPTCalls.TryGetFirstSelectedSlide().SlideIndex)
        ' Assert.Same checks that the lookup by SlideID returns the very same slide object; an ID
        ' of -1 matches no slide and gives Nothing.
        Assert.Same(_pres.Slides(3), SafePPTCalls.TryGetSlideByID(_pres.Slides, _pres.Slides(3).SlideID))
        Assert.Null(SafePPTCalls.TryGetSlideByID(_pres.Slides, -1))
        Assert.Null(SafePPTCalls.TryGetParentGroupOfShape(box))
        Assert.Null(SafePPTCalls.TryGetSelectedChildShapeRange())
    End Sub

    <Fact>
    Public Sub TheUsersShapeSelectionComesBackAfterTheWork()
        _pres.Slides(1).Shapes("Box1").Select()

        ' The restorer notes the selection when it is created and puts it back when the Using
        ' block disposes it, which undoes the selection of Box3.
        Using New ShapeSelectionRestorer()
            _pres.Slides(3).Shapes("Box3").Select()
        End Using

        Assert.Equal("Box1", _app.ActiveWindow.Selection.ShapeRange(1).Name)
    End Sub

    <Fact>
    Public Sub TheUsersSlideSelectionComesBackUnlessItsSlideIsGone()
        _pres.Slides(2).Select()
        Using New OriginalSlideSelectionRestorer(_app)
            _pres.Slides(1).Select()
        End Using
        Assert.Equal(2, _app.ActiveWindow.Selection.SlideRange(1).SlideIndex)

        ' Here slide 2, the slide selected at the start, is deleted inside the block. It cannot be
        ' selected again, so the selection made inside the block, slide 1, stays.
        Using New OriginalSlideSelectionRestorer(_app)
            _pres.Slides(1).Select()
            _pres.Slides(2).Delete()
        End Using
        Assert.Equal(1, _app.ActiveWindow.Selection.SlideRange(1).SlideIndex)
    End Sub

    <Fact>
    Public Sub APresentationIsOpenedOnceAndAnotherOfTheSameNameIsAConflict()
        ' This folder is unique to the run, because the Guid in N format is 32 hex digits with no
        ' hyphens.
        Dim folder = Path.Combine(Path.GetTempPath(), "DMPPTLib.Tests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "Copy"))
        Try
            Dim fullName = Path.Combine(folder, "Deck.pptx")
            _pres.SaveAs(fullName)
            File.Copy(fullName, Path.Combine(folder, "Copy", "Deck.pptx"))
            _pres.Close()
            Dim presentations As New DMPPTLib.iPres
            Dim wasOpened, hasConflict As Boolean

            ' The first request opens the file from folder, so wasOpened is True and no conflict
            ' is reported.
            Dim opened = presentations.GetPresB("Deck.pptx", folder, "", New DMDMSLib.OpenDocumentOptions(isReadOnly:=True), wasOpened, hasConflict, 0, "", "", 0, "")
            Assert.True(wasOpened)
            Assert.False(hasConflict)
            Assert.Equal(fullName, opened.FullName)

            ' Asked again, now with the full name, the library hands back the presentation already
            ' open and reports that it opened nothing.
            Assert.Same(opened, presentations.GetPresB("Deck.pptx", folder, fullName, Nothing, wasOpened, hasConflict, 0, "", "", 0, ""))
            Assert.False(wasOpened)

            ' With the same file name in another folder, the open presentation comes back and
            ' hasConflict is set.
            Assert.Same(opened, presentations.GetPresB("Deck.pptx", Path.Combine(folder, "Copy"), "", Nothing, wasOpened, hasConflict, 0, "", "", 0, ""))
            Assert.True(hasConflict)

            Assert.Null(presentations.GetPresB("Missing.pptx", folder, "", Nothing, wasOpened, hasConflict, 0, "", "", 0, ""))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub SaveAndCloseWritesThePendingChangesBeforeClosing()
        Dim fullName = Path.Combine(Path.GetTempPath(), "DMPPTLib.Tests." & Guid.NewGuid().ToString("N") & ".pptx")
        Try
            _pres.SaveAs(fullName)
            ' The fourth slide is added after the save, so only SaveAndClosePresentation can put
            ' it on disk, and the reopened file shows 4 slides.
            _pres.Slides.Add(4, PowerPoint.PpSlideLayout.ppLayoutBlank)

            SafePPTCalls.SaveAndClosePresentation(_pres)

            Assert.Equal(0, _app.Presentations.Count)
            Assert.Equal(4, _app.Presentations.Open(fullName).Slides.Count)
        Finally
            File.Delete(fullName)
        End Try
    End Sub
End Class
