Imports Xunit
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Excel's sends to Word (TalnoNia hands its selection on with the destination type or the
''' table's layout), the highlight toggle and the highlights it draws, the last colours the menus
''' take from the settings, pictures scaled to the text's width and by a step, and the
''' customization hooks' settings.
''' </summary>
Partial Public Class WordLinkingTests

    <Fact>
    Public Sub ACellSentFromExcelAsTextAndARangeAsTabbedTableAreLinkedAtTheSelection()
        ' The cell goes in as text at the end, position 20. The range then goes in at 0 as tabbed
        ' lines ended by vbCr, ahead of the original text, as the content assertion shows.
        _workbook.Worksheets(1).Range("B3").Select()
        _word.Selection.SetRange(20, 20)

        Assert.Equal(1, _global.QuickGrabFromXL(New Object() {"", False, False, DMVBLibB.iVBLibConst2.dmDestText, False}))
        _workbook.Worksheets(1).Range("A1:B2").Select()
        _word.Selection.SetRange(0, 0)
        Assert.Equal(1, _global.BuildTabbedTableCalledFromXL(New Object() {1, 1, 12, 30, False}))

        Assert.Equal("Region" & vbTab & "Sales" & vbCr & "North" & vbTab & "120" & "Net sales by region:80" & vbCr, _document.Content.Text)
        Assert.Equal(2, _global.LinkedItemsInDoc().Count)
    End Sub

    ''' <summary>
    ''' The toggle draws a linked table's outer borders in the highlight colour (the left one alone
    ''' with HighlightLeftOnly) and gives them back what they were.
    ''' </summary>
    <Fact>
    Public Sub HighlightingLinksIsOffUntilToggledOnAndDrawsTheLinkedTablesBorders()
        _word.Selection.SetRange(20, 20)
        _global.BuildWordTableCalledFromXL("Sales")
        ' The top border is hidden first, so toggling off can be seen to restore it as hidden
        ' rather than visible.
        Dim borders As Word.Borders = _document.Tables(1).Borders
        borders(Word.WdBorderType.wdBorderTop).Visible = False
        Assert.False(_global.HighlightLinks())
        Try
            ' With 255 written as the highlight colour, toggling on gives the top border that
            ' colour and makes it visible, and the right border widens to 2.25 pt. Toggling off
            ' returns each border to automatic colour, hidden and 0.5 pt.
            mPL.WriteSetting(mConst.dmRegLinkHighlightColor, 255)
            _global.ToggleHighlightLinks()
            Assert.True(_global.HighlightLinks())
            Assert.Equal((CType(255, Word.WdColor), True, Word.WdLineWidth.wdLineWidth225pt), (borders(Word.WdBorderType.wdBorderTop).Color, borders(Word.WdBorderType.wdBorderTop).Visible, borders(Word.WdBorderType.wdBorderRight).LineWidth))

            _global.ToggleHighlightLinks()
            Assert.False(_global.HighlightLinks())
            Assert.Equal((Word.WdColor.wdColorAutomatic, False, Word.WdLineWidth.wdLineWidth050pt), (borders(Word.WdBorderType.wdBorderTop).Color, borders(Word.WdBorderType.wdBorderTop).Visible, borders(Word.WdBorderType.wdBorderRight).LineWidth))
            ' With the left-edge-only setting on, a third toggle colours only the left border, and
            ' the top border stays automatic.
            mPL.WriteSetting(mConst.dmRegHighlightLeftEdgeOnly, True)
            _global.ToggleHighlightLinks()
            Assert.Equal((Word.WdColor.wdColorAutomatic, CType(255, Word.WdColor)), (borders(Word.WdBorderType.wdBorderTop).Color, borders(Word.WdBorderType.wdBorderLeft).Color))
        Finally
            ' Highlighting is turned off and both settings are written as empty strings so that
            ' later tests start without them.
            _global.SetHighlightLinks(False)
            mPL.WriteSetting(mConst.dmRegLinkHighlightColor, "")
            mPL.WriteSetting(mConst.dmRegHighlightLeftEdgeOnly, "")
        End Try
    End Sub

    <Fact>
    Public Sub TheMenusTakeTheLastColourUsedFromTheSettings()
        ' The last fill colour is written before CreateDMMenus reads the settings, so
        ' ApplyFillColor without an argument shades the selection with 12345.
        mPL.WriteSetting("WDLastFillColor", 12345)

        _global.CreateDMMenus()
        _global.ApplyFillColor()

        Assert.Equal(12345, CInt(_word.Selection.Shading.BackgroundPatternColor))
    End Sub

    <Fact>
    Public Sub PicturesScaledToFitTakeTheTextsWidthAndGrowOnlyWhenTheSettingSays()
        ' A 720x360 picture and a 96x48 one, both placed in the document.
        Dim wide As String = Picture(720, 360), narrow As String = Picture(96, 48)
        Try
            Dim big = _document.Content.InlineShapes.AddPicture(wide)
            Dim small = _document.Content.InlineShapes.AddPicture(narrow)
            Dim smallWidth As Single = small.Width
            _word.Selection.SetRange(0, 1)

            ' Fitting brings the wide picture to 468 wide and keeps its 2:1 ratio, so 234 high,
            ' while the narrow one is left as it was. Once ScaleUpToFit is written True, the
            ' narrow picture grows to the same 468 by 234.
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

    ''' <summary>The scaling hot keys' step: the ScaleInterval setting, a percentage of the picture's size.</summary>
    <Fact>
    Public Sub SelectedPicturesAreScaledUpAndDownByTheScaleInterval()
        Dim file As String = Picture(96, 48)
        Try
            ' With no ScaleInterval written, the first step is expected to leave the width at 72.
            ' At 25 percent, 72 by 36 becomes 90 by 45. Stepping down takes 25 percent of the
            ' current size, 90 × 0.75 = 67.5, not back to 72.
            Dim shape = _document.Content.InlineShapes.AddPicture(file)
            _word.Selection.SetRange(0, 1)
            _global.ScaleShapeUp()
            Assert.Equal(72.0F, shape.Width)

            mPL.WriteSetting(mConst.dmRegScaleInterval, "25")
            _global.ScaleShapeUp()
            Assert.Equal((90.0F, 45.0F), (shape.Width, shape.Height))
            _global.ScaleShapeDown()
            Assert.Equal(67.5F, shape.Width)
        Finally
            mPL.WriteSetting(mConst.dmRegScaleInterval, "")
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub TheCustomizationHooksAnswerTheUsersSettingsOfTheirNames()
        ' With neither setting written, the hooks answer False and an empty string. After the
        ' writes they return the values exactly as written, and Finally clears both.
        Assert.Equal((False, ""), (_global.SuppressPaste(), _global.OnDMSave1()))
        Try
            mPL.WriteSetting(mConst.dmRegSuppressPaste, True)
            mPL.WriteSetting(mConst.dmRegOnDMSave1, "SaveMacro")

            Assert.Equal((True, "SaveMacro"), (_global.SuppressPaste(), _global.OnDMSave1()))
        Finally
            mPL.WriteSetting(mConst.dmRegSuppressPaste, "")
            mPL.WriteSetting(mConst.dmRegOnDMSave1, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes a blank PNG of the given pixel size to a uniquely named temporary file and returns
    ''' its path. Callers delete the file in their Finally blocks.
    ''' </summary>
    Private Shared Function Picture(width As Integer, height As Integer) As String
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "LanteRenPicture" & Guid.NewGuid().ToString("N") & ".png")
        Using bitmap As New System.Drawing.Bitmap(width, height)
            bitmap.Save(file, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

End Class
