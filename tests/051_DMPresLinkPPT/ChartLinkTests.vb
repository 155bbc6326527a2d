Imports System.IO
Imports System.Threading
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports BelreVo.Utilities.Office
Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' A chart of the Excel the add-in starts, linked into the slide as a picture (QuickGrab's default:
''' Excel copies the chart's picture, the slide pastes it), listed with its source and placed again
''' from the workbook on update.
''' </summary>
<Collection("PowerPoint")>
Public Class ChartLinkTests

    <Fact>
    Public Sub AChartLinkedAsAPictureIsListedWithItsSourceAndPlacedAgainOnUpdate()
        ' RunWithExcel passes the body three arguments: the add-in's handler, the slide to link
        ' into and the Excel application the grab reads from.
        OfficeThread.RunWithExcel(
            Sub(handler, slide, excel)
                Dim book As Excel.Workbook = excel.Workbooks.Add()
                Dim sheet As Excel.Worksheet = book.Worksheets(1)
                sheet.Range("A1").Value = "Sales" : sheet.Range("A2").Value = 120
                Dim chart As Excel.ChartObject = sheet.ChartObjects().Add(100, 50, 300, 200)
                ' The chart has to be the selection in Excel when QuickGrab runs.
                chart.Select()

                Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.QuickGrab(True))
                Dim picture = slide.Shapes(1)
                Assert.Equal(MsoShapeType.msoPicture, picture.Type)
                Assert.Equal(300.0F, picture.Width)
                Assert.Equal(200.0F, picture.Height)
                Dim item As cLinkItem = handler.GetLinkedItems(picture)(0)
                Assert.Equal(book.Name, CType(item, ILinkedItemInfo).SourceFile)
                ' A chart's source address is the sheet name, "!" and the chart object's name, for
                ' example "Sheet1!Chart 1".
                Assert.Equal(sheet.Name & "!" & chart.Name, item.SrcLM.AddrActual)

                picture.Left = 40 : picture.Top = 60 : picture.Width = 150 : picture.Height = 100
                Dim result = handler.UpdateLinkItemsForOIRemote({New ShapeRef(CStr(picture.Id), picture.Name, CStr(slide.SlideID))}, New RefreshShapeLinksOptions With {.Silent = True})

                Assert.False(result.Error)
                Assert.Equal(1, slide.Shapes.Count)
                Dim placed = slide.Shapes(1)
                ' The update swaps the picture for a new shape, so the Id changes while the slide
                ' still holds exactly one shape.
                Assert.NotEqual(picture.Id, placed.Id)
                Assert.Equal(MsoShapeType.msoPicture, placed.Type)
                Assert.Equal({40.0F, 60.0F, 150.0F, 100.0F}, {placed.Left, placed.Top, placed.Width, placed.Height})
                ' One link name is still counted after the swap, so the old picture's link does
                ' not stay next to the new one's.
                Assert.Equal(1, handler.TotalNames())
            End Sub)
    End Sub

End Class
