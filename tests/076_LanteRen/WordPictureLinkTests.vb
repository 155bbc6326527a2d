Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports Extensibility
Imports LanteRen
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' A chart of the stand-in workbook linked into Word as a picture (QuickGrab's default: Excel copies
''' the chart's picture, Word pastes it at the selection), listed with its source and pasted again
''' on update.
''' </summary>
<Collection("Word")>
Public Class WordPictureLinkTests
    Inherits ConnectedWord

    ''' <summary>
    ''' The workbook is left empty, since the chart needs no cell data for its picture.
    ''' </summary>
    Private ReadOnly _workbook As Excel.Workbook

    Public Sub New()
        Dim xl As Excel.Application = mXLA.GetXL(True)
        _workbook = xl.Workbooks.Add()
    End Sub

    Public Overrides Sub Dispose()
        Dim xl As Excel.Application = mXLA.GetXL(False)
        ' Workbooks are closed from the front without saving until none is left.
        Do While xl.Workbooks.Count > 0
            xl.Workbooks(1).Close(False)
        Loop
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub AChartLinkedAsAPictureIsListedWithItsSourceAndPastedAgainOnUpdate()
        Dim sheet As Excel.Worksheet = _workbook.Worksheets(1)
        ' The chart is added at left 100 and top 50, sized 300 by 200 points; the pasted picture
        ' keeps 300 by 200.
        Dim chart As Excel.ChartObject = sheet.ChartObjects().Add(100, 50, 300, 200)
        ' Selecting the chart makes it what QuickGrab takes.
        chart.Select()
        _word.Selection.SetRange(20, 20)

        ' QuickGrab returns the number of items it linked: 1.
        Assert.Equal(1, _global.QuickGrab(True))

        Dim picture As Word.InlineShape = _document.Content.InlineShapes(1)
        Assert.Equal({300.0F, 200.0F}, {picture.Width, picture.Height})
        Dim item As cLinkObject = _global.LinkedItemsInDoc().Item(1)
        ' A picture link is typed dmDestDMShape, and its AddrActual holds the chart's name instead
        ' of a cell address.
        Assert.Equal(DMVBLibB.mConst.dmDestDMShape, item.ObjectType())
        Assert.Equal(_workbook.Name, item.SrcLM.FileName)
        Assert.Equal(chart.Name, item.SrcLM.AddrActual)

        ' The picture is resized before the update. The pasted picture is a new inline shape
        ' (NotSame) but takes 150 by 100, and the count stays 1, so it replaces the old one
        ' instead of being added beside it.
        picture.Width = 150 : picture.Height = 100
        Assert.Equal(1, _global.UpdateAllSilent())

        Assert.Equal(1, _document.Content.InlineShapes.Count)
        Dim placed As Word.InlineShape = _document.Content.InlineShapes(1)
        Assert.NotSame(picture, placed)
        Assert.Equal({150.0F, 100.0F}, {placed.Width, placed.Height})
    End Sub

End Class
