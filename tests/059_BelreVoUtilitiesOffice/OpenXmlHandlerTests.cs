/*
 * Builds small .xlsx files with the Open XML SDK and checks that
 * OpenXmlHandler.FindReferredNamedObjects sets IsReferred on each name it finds in use. The helper
 * saves the built workbook to a temp file and scans that path. Each test places the only use of a
 * name somewhere the scan has to reach: on each of many sheets, on a worksheet that follows a
 * chart sheet, or in a line chart series under a sheet's drawing.
 */
using System;
using System.IO;
using System.Linq;
using BelreVo.Utilities.Office.OiRemote.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Xunit;
using Charts = DocumentFormat.OpenXml.Drawing.Charts;
using Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet;

namespace BelreVo.Utilities.Office.Tests
{
    public class OpenXmlHandlerTests
    {
        /// <summary>Saves the workbook that build makes to a file and scans it for the names.</summary>
        private static void FindReferredNamedObjects(Action<WorkbookPart> build, ExcelNamedObject[] names)
        {
            // A random file name keeps runs apart, and the finally block deletes the file even
            // when building or scanning throws.
            string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xlsx");
            try
            {
                // Disposing the document writes the package to disk, which has to happen before
                // the handler opens the path.
                using (var document = SpreadsheetDocument.Create(path, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
                {
                    build(document.AddWorkbookPart());
                }

                OpenXmlHandler.FindReferredNamedObjects(path, names);
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void FindReferredNamedObjects_MarksTheNamesUsedOnEverySheetOfAWorkbook()
        {
            // Name Total i is used only on sheet i, in 400 formulas of the form SUM(Total i)*r.
            // All names are marked only if all 24 sheets, 9,600 formulas in all, are scanned.
            const int sheetCount = 24;
            var names = Enumerable.Range(1, sheetCount)
                .Select(i => new ExcelNamedObject { Name = "Total" + i, Scope = -1 }).ToArray();

            FindReferredNamedObjects(workbookPart =>
            {
                var sheets = new Sheets();
                for (uint i = 1; i <= sheetCount; i++)
                {
                    var rows = Enumerable.Range(1, 400).Select(r => new Row(
                        new Cell { CellReference = "A" + r, CellFormula = new CellFormula($"SUM(Total{i})*{r}") }));
                    var sheetPart = workbookPart.AddNewPart<WorksheetPart>();
                    sheetPart.Worksheet = new Worksheet(new SheetData(rows));
                    // GetIdOfPart gives the relationship id that ties each Sheet entry to its
                    // worksheet part.
                    sheets.Append(new Sheet { Id = workbookPart.GetIdOfPart(sheetPart), SheetId = i, Name = "Sheet" + i });
                }
                workbookPart.Workbook = new Workbook(sheets);
            }, names);

            // Each name is passed as the assertion message, so a failure shows which name was left
            // unmarked.
            Assert.All(names, n => Assert.True(n.IsReferred, n.Name));
        }

        [Fact]
        public void FindReferredNamedObjects_PassesOverAChartSheet()
        {
            var names = new[] { new ExcelNamedObject { Name = "Total", Scope = -1 } };

            FindReferredNamedObjects(workbookPart =>
            {
                // The chart sheet is listed first and holds no cells, so the name in Sheet1's
                // Total*2 is found only if the scan moves past it.
                var chartSheetPart = workbookPart.AddNewPart<ChartsheetPart>();
                chartSheetPart.Chartsheet = new Chartsheet();
                var sheetPart = workbookPart.AddNewPart<WorksheetPart>();
                sheetPart.Worksheet = new Worksheet(new SheetData(new Row(
                    new Cell { CellReference = "A1", CellFormula = new CellFormula("Total*2") })));
                workbookPart.Workbook = new Workbook(new Sheets(
                    new Sheet { Id = workbookPart.GetIdOfPart(chartSheetPart), SheetId = 1, Name = "Chart1" },
                    new Sheet { Id = workbookPart.GetIdOfPart(sheetPart), SheetId = 2, Name = "Sheet1" }));
            }, names);

            Assert.True(names[0].IsReferred);
        }

        [Fact]
        public void FindReferredNamedObjects_MarksANameThatOnlyALineChartSeriesOnTheSheetRefersTo()
        {
            var names = new[] { new ExcelNamedObject { Name = "Sales", Scope = 0 } };

            FindReferredNamedObjects(workbookPart =>
            {
                var sheetPart = workbookPart.AddNewPart<WorksheetPart>();
                // This sheet has no cells. The only use of Sales is the series values formula
                // Sheet1!Sales in a chart under the sheet's drawing, so marking it requires the
                // chart parts to be scanned.
                sheetPart.Worksheet = new Worksheet(new SheetData());
                var drawingsPart = sheetPart.AddNewPart<DrawingsPart>();
                drawingsPart.WorksheetDrawing = new Xdr.WorksheetDrawing();
                var chartPart = drawingsPart.AddNewPart<ChartPart>();
                chartPart.ChartSpace = new Charts.ChartSpace(new Charts.Chart(new Charts.PlotArea(new Charts.LineChart(
                    new Charts.LineChartSeries(new Charts.Index { Val = 0 }, new Charts.Order { Val = 0 },
                        new Charts.Values(new Charts.NumberReference(new Charts.Formula("Sheet1!Sales"))))))));
                workbookPart.Workbook = new Workbook(new Sheets(
                    new Sheet { Id = workbookPart.GetIdOfPart(sheetPart), SheetId = 1, Name = "Sheet1" }));
            }, names);

            Assert.True(names[0].IsReferred);
        }
    }
}
