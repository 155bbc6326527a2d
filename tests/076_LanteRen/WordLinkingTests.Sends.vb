Imports Xunit

''' <summary>
''' Excel's sends to Word (TalnoNia hands its selection on with the destination type or the
''' table's layout) and the highlight toggle.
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

End Class
