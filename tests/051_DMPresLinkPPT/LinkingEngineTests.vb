Imports System.IO
Imports System.Threading
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Win32
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The Excel-to-slides linking engine: PowerPoint's add-in reaches the Excel add-in's handler
''' (RensaLor's dispatcher, through the director) in the Excel it starts (Mono has no running-object
''' table, so the Excel that runs is the one the add-in starts), links the range selected there into
''' the slide and updates it from the workbook.
''' </summary>
<Collection("PowerPoint")>
Public Class LinkingEngineTests

    <Fact>
    Public Sub AnExcelRangeLinkedAsATableAndACellAsTextAreListedAndUpdatedFromTheWorkbook()
        OfficeThread.RunWithExcel(
            Sub(handler, slide, excel)
                ' The new workbook stays open and unsaved for the whole test, so both the imports
                ' and the update read it from memory.
                Dim sheet As Excel.Worksheet = excel.Workbooks.Add().Worksheets(1)
                sheet.Range("A1").Value = "Region" : sheet.Range("B1").Value = "Sales"
                sheet.Range("A2").Value = "North" : sheet.Range("B2").Value = 120
                sheet.Range("A1:B2").Select()

                ' The selected A1:B2 becomes a two-by-two table, so its cell (2, 2) shows B2's
                ' value, 120.
                Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportXLRangeAsPPTTable(True))
                ' Text import takes the single selected cell, so A2 has to be selected before the
                ' second import.
                sheet.Range("A2").Select()
                Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportCellFromXLAsTextFromPPA(True))
                ' Shapes are numbered in the order they were added: the table first, then the
                ' text.
                Dim table = slide.Shapes(1)
                Dim text = slide.Shapes(2)
                Assert.Equal("120", table.Table.Cell(2, 2).Shape.TextFrame.TextRange.Text)
                Assert.Equal("North", text.TextFrame.TextRange.Text)
                ' Each of the two imports registers one link name.
                Assert.Equal(2, handler.TotalNames())

                sheet.Range("A2").Value = "South"
                sheet.Range("B2").Value = 150
                ' Both shapes are named by Id, name and slide ID as strings. The new values
                ' "South" and 150 can only come from the workbook.
                Dim result = handler.UpdateLinkItemsForOIRemote({New ShapeRef(CStr(table.Id), table.Name, CStr(slide.SlideID)), New ShapeRef(CStr(text.Id), text.Name, CStr(slide.SlideID))}, New RefreshShapeLinksOptions With {.Silent = True})

                Assert.False(result.Error)
                Assert.Equal("150", table.Table.Cell(2, 2).Shape.TextFrame.TextRange.Text)
                Assert.Equal("South", text.TextFrame.TextRange.Text)
                Assert.Equal(2, slide.Shapes.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub AnUpdateWhoseWorkbookIsGoneSaysItsSourceCouldNotBeLocated()
        OfficeThread.RunWithExcel(
            Sub(handler, slide, excel)
                Dim book = excel.Workbooks.Add()
                Dim sheet As Excel.Worksheet = book.Worksheets(1)
                sheet.Range("A1").Value = "North"
                sheet.Range("A1").Select()
                Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportCellFromXLAsTextFromPPA(True))
                Dim text = slide.Shapes(1)
                ' The book was never saved, and closing it without saving leaves no workbook or
                ' file for the update to find.
                book.Close(False)

                Dim result = handler.UpdateLinkItemsForOIRemote({New ShapeRef(CStr(text.Id), text.Name, CStr(slide.SlideID))}, New RefreshShapeLinksOptions With {.Silent = True})

                ' Exactly one refresh failure is expected, and its message carries its error code
                ' in parentheses.
                Dim failed = Assert.Single(result.FailedRefreshes)
                Assert.Equal("The source could not be located (" & failed.ErrorCode & ")", failed.ErrorMessage)
            End Sub)
    End Sub

    ''' <summary>
    ''' The shape without a link has no update of its own, so the failure named is the linked shape's.
    ''' </summary>
    <Fact>
    Public Sub ASilentUpdateNamesTheLinkedShapeThatFailedAndNotAnUnlinkedShapeBeforeIt()
        OfficeThread.RunWithExcel(
            Sub(handler, slide, excel)
                ' The plain text box is added first, so it is Shapes(1) and the linked text that
                ' follows is Shapes(2).
                Dim plain = slide.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, 0, 0, 100, 20)
                Dim book = excel.Workbooks.Add()
                Dim sheet As Excel.Worksheet = book.Worksheets(1)
                sheet.Range("A1").Value = "North"
                sheet.Range("A1").Select()
                Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportCellFromXLAsTextFromPPA(True))
                Dim text = slide.Shapes(2)
                book.Close(False)

                Dim result = handler.UpdateLinkItemsForOIRemote({New ShapeRef(CStr(plain.Id), plain.Name, CStr(slide.SlideID)), New ShapeRef(CStr(text.Id), text.Name, CStr(slide.SlideID))}, New RefreshShapeLinksOptions With {.Silent = True})

                Dim failed = Assert.Single(result.FailedRefreshes)
                ' Although the unlinked text box comes first in the list, the single failure
                ' belongs to the linked text.
                Assert.Equal(text.Name, failed.ShapeRef.Name)
                Assert.Equal("The source could not be located (" & failed.ErrorCode & ")", failed.ErrorMessage)
            End Sub)
    End Sub

    ''' <summary>
    ''' Excel saves the range as a workbook of its own, which the slide embeds as an Excel sheet;
    ''' an update embeds it again in the old one's place, at its size.
    ''' </summary>
    <Fact>
    Public Sub AnExcelRangeEmbeddedAsASheetIsEmbeddedAgainInItsPlaceOnUpdate()
        OfficeThread.RunWithExcel(
            Sub(handler, slide, excel)
                Dim sheet As Excel.Worksheet = excel.Workbooks.Add().Worksheets(1)
                sheet.Range("A1").Value = "Sales" : sheet.Range("A2").Value = 120
                sheet.Range("A1:A2").Select()

                ' ImportXLRangeAsXLS embeds the range. "Excel.Sheet.12" is the ProgID of an
                ' embedded workbook in the .xlsx format.
                Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportXLRangeAsXLS(True))
                Dim embedded = slide.Shapes(1)
                Assert.Equal(Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject, embedded.Type)
                Assert.Equal("Excel.Sheet.12", embedded.OLEFormat.ProgID)
                embedded.Width = 100

                Dim result = handler.UpdateLinkItemsForOIRemote({New ShapeRef(CStr(embedded.Id), embedded.Name, CStr(slide.SlideID))}, New RefreshShapeLinksOptions With {.Silent = True})

                Assert.False(result.Error)
                Assert.Equal(1, slide.Shapes.Count)
                ' A different Id with the count still at one means the update put a new object in
                ' place of the old one.
                Assert.NotEqual(embedded.Id, slide.Shapes(1).Id)
                Assert.Equal((100.0F, "Excel.Sheet.12"), (slide.Shapes(1).Width, slide.Shapes(1).OLEFormat.ProgID))
            End Sub)
    End Sub

    ''' <summary>
    ''' The user's selected linked table is not among the shapes OiRemote names, so it stays as it was.
    ''' </summary>
    <Fact>
    Public Sub RefreshingLinksOfShapesNotOnTheSlideLeavesTheSelectedLinkedShapeAlone()
        OfficeThread.RunWithExcel(
            Sub(handler, slide, excel)
                Dim sheet As Excel.Worksheet = excel.Workbooks.Add().Worksheets(1)
                sheet.Range("A1").Value = "North" : sheet.Range("B1").Value = 120
                sheet.Range("A1:B1").Select()
                Assert.Equal(DMVBLibB.mConst.dmLocateOK, handler.ImportXLRangeAsPPTTable(True))
                Dim table = slide.Shapes(1)
                ' B1 is changed after the import, so any update of the table would show 999
                ' instead of 120.
                sheet.Range("B1").Value = 999
                ' The linked table is selected, so an update that worked from the selection would
                ' reach it.
                table.Select()

                ' Neither Id "9999" nor the name "Missing" is on the slide; the request reports an
                ' error without touching the table.
                Dim result = handler.UpdateLinkItemsForOIRemote({New ShapeRef("9999", "Missing", CStr(slide.SlideID))}, New RefreshShapeLinksOptions With {.Silent = True})

                Assert.True(result.Error)
                ' Cell (1, 2) still shows 120, so the selected table was not updated.
                Assert.Equal("120", table.Table.Cell(1, 2).Shape.TextFrame.TextRange.Text)
            End Sub)
    End Sub


End Class
