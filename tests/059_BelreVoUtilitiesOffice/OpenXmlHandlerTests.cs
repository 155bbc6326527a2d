using System.IO;
using System.Linq;
using BelreVo.Utilities.Office.OiRemote.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Xunit;

namespace BelreVo.Utilities.Office.Tests
{
    public class OpenXmlHandlerTests
    {
        [Fact]
        public void FindReferredNamedObjects_MarksTheNamesUsedOnEverySheetOfAWorkbook()
        {
            const int sheetCount = 24;
            string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xlsx");
            try
            {
                using (var document = SpreadsheetDocument.Create(path, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
                {
                    var workbookPart = document.AddWorkbookPart();
                    var sheets = new Sheets();
                    for (uint i = 1; i <= sheetCount; i++)
                    {
                        var rows = Enumerable.Range(1, 400).Select(r => new Row(
                            new Cell { CellReference = "A" + r, CellFormula = new CellFormula($"SUM(Total{i})*{r}") }));
                        var sheetPart = workbookPart.AddNewPart<WorksheetPart>();
                        sheetPart.Worksheet = new Worksheet(new SheetData(rows));
                        sheets.Append(new Sheet { Id = workbookPart.GetIdOfPart(sheetPart), SheetId = i, Name = "Sheet" + i });
                    }
                    workbookPart.Workbook = new Workbook(sheets);
                }
                var names = Enumerable.Range(1, sheetCount)
                    .Select(i => new ExcelNamedObject { Name = "Total" + i, Scope = -1 }).ToArray();

                OpenXmlHandler.FindReferredNamedObjects(path, names);

                Assert.All(names, n => Assert.True(n.IsReferred, n.Name));
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void FindReferredNamedObjects_PassesOverAChartSheet()
        {
            string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xlsx");
            try
            {
                using (var document = SpreadsheetDocument.Create(path, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
                {
                    var workbookPart = document.AddWorkbookPart();
                    var chartSheetPart = workbookPart.AddNewPart<ChartsheetPart>();
                    chartSheetPart.Chartsheet = new Chartsheet();
                    var sheetPart = workbookPart.AddNewPart<WorksheetPart>();
                    sheetPart.Worksheet = new Worksheet(new SheetData(new Row(
                        new Cell { CellReference = "A1", CellFormula = new CellFormula("Total*2") })));
                    workbookPart.Workbook = new Workbook(new Sheets(
                        new Sheet { Id = workbookPart.GetIdOfPart(chartSheetPart), SheetId = 1, Name = "Chart1" },
                        new Sheet { Id = workbookPart.GetIdOfPart(sheetPart), SheetId = 2, Name = "Sheet1" }));
                }
                var names = new[] { new ExcelNamedObject { Name = "Total", Scope = -1 } };

                OpenXmlHandler.FindReferredNamedObjects(path, names);

                Assert.True(names[0].IsReferred);
            }
            finally
            {
                File.Delete(path);
            }
        }
    }
}
