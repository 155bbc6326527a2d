Imports Xunit

''' <summary>
''' Excel's sends to Word (TalnoNia hands its selection on with the destination type or the
''' table's layout), the highlight toggle, the last colours the menus take from the settings and
''' pictures scaled to the text's width.
''' </summary>
Partial Public Class WordLinkingTests

    <Fact>
    Public Sub ACellSentFromExcelAsTextAndARangeAsTabbedTableAreLinkedAtTheSelection()
        _workbook.Worksheets(1).Range("B3").Select()
        _word.Selection.SetRange(20, 20)

        Assert.Equal(1, _global.QuickGrabFromXL(New Object() {"", False, False, DMVBLibB.iVBLibConst2.dmDestText, False}))
        _workbook.Worksheets(1).Range("A1:B2").Select()
        _word.Selection.SetRange(0, 0)
        Assert.Equal(1, _global.BuildTabbedTableCalledFromXL(New Object() {1, 1, 12, 30, False}))

        Assert.Equal("Region" & vbTab & "Sales" & vbCr & "North" & vbTab & "120" & "Net sales by region:80" & vbCr, _document.Content.Text)
        Assert.Equal(2, _global.LinkedItemsInDoc().Count)
    End Sub

    <Fact>
    Public Sub HighlightingLinksIsOffUntilToggledOn()
        Assert.False(_global.HighlightLinks())

        _global.ToggleHighlightLinks()
        Assert.True(_global.HighlightLinks())
        _global.ToggleHighlightLinks()
        Assert.False(_global.HighlightLinks())
    End Sub

    <Fact>
    Public Sub TheMenusTakeTheLastColourUsedFromTheSettings()
        mPL.WriteSetting("WDLastFillColor", 12345)

        _global.CreateDMMenus()
        _global.ApplyFillColor()

        Assert.Equal(12345, CInt(_word.Selection.Shading.BackgroundPatternColor))
    End Sub

    <Fact>
    Public Sub PicturesScaledToFitTakeTheTextsWidthAndGrowOnlyWhenTheSettingSays()
        Dim wide As String = Picture(720, 360), narrow As String = Picture(96, 48)
        Try
            Dim big = _document.Content.InlineShapes.AddPicture(wide)
            Dim small = _document.Content.InlineShapes.AddPicture(narrow)
            Dim smallWidth As Single = small.Width
            _word.Selection.SetRange(0, 1)

            _global.ScaleShapeToFit()
            Assert.Equal((468.0F, 234.0F), (big.Width, big.Height))
            Assert.Equal(smallWidth, small.Width)

            mPL.WriteSetting(mConst.dmRegScaleUpToFit, True)
            _global.ScaleShapeToFit()
            Assert.Equal((468.0F, 234.0F), (small.Width, small.Height))
        Finally
            IO.File.Delete(wide)
            IO.File.Delete(narrow)
        End Try
    End Sub

    Private Shared Function Picture(width As Integer, height As Integer) As String
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "LanteRenPicture" & Guid.NewGuid().ToString("N") & ".png")
        Using bitmap As New System.Drawing.Bitmap(width, height)
            bitmap.Save(file, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

End Class
