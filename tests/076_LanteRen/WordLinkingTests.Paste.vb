Imports LanteRen
Imports Xunit
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Linked items cut or copied and pasted with Word's text: the tests do Word's part (the text
''' taken out and put in, a pasted table) between the add-in's events.
''' </summary>
Partial Public Class WordLinkingTests

    <Fact>
    Public Sub ACopiedLinkedTextIsLinkedAgainWhereItIsPastedAndTheTextsAfterMove()
        ' B2's 120 is sent as text at position 20. The range 19 to 23 then copies the colon before
        ' it together with the three digits.
        _workbook.Worksheets(1).Range("B2").Select()
        _word.Selection.SetRange(20, 20)
        _global.ImportCellFromXLAsText()
        _word.Selection.SetRange(19, 23)
        _global.CopyEvent()

        _word.Selection.SetRange(0, 0)
        ' The test does Word's own paste between BeforePasteEvent and AfterPasteEvent by writing
        ' ":120" at 0. The add-in links the pasted digits to the same source.
        _global.BeforePasteEvent()
        _document.Range(0, 0).Text = ":120"
        _global.AfterPasteEvent()

        _workbook.Worksheets(1).Range("B2").Value = 150
        ' Two items update, the original and the pasted copy, and both now read 150. The original
        ' text has moved four characters right because of the paste.
        Assert.Equal(2, _global.UpdateAllSilent())
        Assert.Equal(":150Net sales by region:150" & vbCr, _document.Content.Text)
    End Sub

    <Fact>
    Public Sub ACutLinkedTextKeepsItsLinkWhereItIsPastedOnce()
        _workbook.Worksheets(1).Range("B2").Select()
        _word.Selection.SetRange(20, 20)
        _global.ImportCellFromXLAsText()
        Dim id As String = CType(_global.LinkedItemsInDoc().Item(1), cLinkObject).LinkID
        _word.Selection.SetRange(20, 23)
        _global.CutEvent()
        ' Word's cut is played by clearing 20 to 23 after CutEvent. Until a paste, the document
        ' lists no linked item.
        _document.Range(20, 23).Text = ""
        Assert.Equal(0, _global.LinkedItemsInDoc().Count)

        ' The text is pasted twice, first at 0 and then at 3. Only one link comes back: a single
        ' item with the cut item's ID, whose range starts at 0.
        For Each place In {0, 3}
            _word.Selection.SetRange(place, place)
            _global.BeforePasteEvent()
            _document.Range(place, place).Text = "120"
            _global.AfterPasteEvent()
        Next

        Dim item As cLinkObject = _global.LinkedItemsInDoc().Item(1)
        Assert.Equal((1, id, "120"), (_global.LinkedItemsInDoc().Count, item.LinkID, item.MyRange().Text))
        Assert.Equal(0, item.MyRange().Start)
    End Sub

    ''' <summary>A linked table pasted (as Word pastes a copy, another table) is linked to the same source.</summary>
    <Fact>
    Public Sub ACopiedLinkedTableIsLinkedAgainAndAPasteIntoItWouldChangeIt()
        _word.Selection.SetRange(20, 20)
        _global.BuildWordTableCalledFromXL("Sales")
        ' With the caret in the linked table, a paste would change it. At 0, outside any table, it
        ' would not.
        Assert.True(_global.PasteWillChangeTables())
        _global.CopyEvent()

        _word.Selection.SetRange(0, 0)
        Assert.False(_global.PasteWillChangeTables())
        _global.BeforePasteEvent()
        ' A 3x2 table plays Word's pasted copy. After AfterPasteEvent it is linked to the same
        ' source, so the update counts two items and fills it with North. Its ID differs from the
        ' original, which is now Tables(2).
        Dim pasted As Word.Table = _document.Tables.Add(_document.Range(0, 0), 3, 2)
        _global.AfterPasteEvent()

        Assert.Equal(2, _global.UpdateAllSilent())
        Assert.Equal("North", pasted.Cell(2, 1).Range.Text.TrimEnd(ChrW(13), ChrW(7)))
        Assert.NotEqual(_document.Tables(2).ID, pasted.ID)
    End Sub

End Class
