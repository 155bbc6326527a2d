/*
 * Tests how the task pane splits an Excel formula into range and text sections, and how it
 * resolves references while joining quoted parts. WithExcel saves the process-wide Globals host,
 * installs a new Excel application with one added workbook, hands the test its active sheet, and
 * restores the saved host in finally. Split fails the test if the splitter returns false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using Xunit;

namespace BelreVo.TaskPane.Lib.Tests
{
    using Excel = Microsoft.Office.Interop.Excel;

    /// <summary>
    /// A cell's formula read as the pane reads it, with Excel (the stand-in) as the host for the
    /// case; the host the process had before is given back afterwards.
    /// </summary>
    public class ExcelFormulaTests
    {
        private static void WithExcel(Action<Excel.Worksheet> test)
        {
            var application = Globals.OfficeApplication;
            var info = Globals.OfficeAppInfo;
            try
            {
                var excel = new Excel.ApplicationClass();
                Globals.InitializeOfficeApplication(excel);
                excel.Workbooks.Add();
                test((Excel.Worksheet)excel.ActiveSheet);
            }
            finally
            {
                Globals.OfficeApplication = application;
                Globals.OfficeAppInfo = info;
            }
        }

        private static IEnumerable<string> Split(string formula, Excel.Range cell)
        {
            Assert.True(ExcelFormulaSplitter.SplitEqualsFdsCodes(formula, cell, 0, out List<ExcelFormulaSection> sections));
            // Each section becomes one string, such as "range A1", so a test compares kinds and
            // texts in a single sequence.
            return sections.Select(s => (s is RangeExcelFormulaSection ? "range " : "text ") + s.Text);
        }

        [Fact]
        public void AReferenceIsSplitOffOnlyWhereItStandsAlone() => WithExcel(sheet =>
        {
            var cell = sheet.Range["C1"];

            // The A1 inside the quotes stays part of the text section, so only the unquoted A1 is
            // a range.
            Assert.Equal(new[] { "range A1", "text &\"A1\"" }, Split("=A1&\"A1\"", cell));
            // The sheet-qualified reference keeps its Sheet1! prefix in one range section, and the
            // + between the references is its own text section.
            Assert.Equal(new[] { "range Sheet1!A1", "text +", "range A1" }, Split("=Sheet1!A1+A1", cell));
        });

        [Fact]
        public void AnEmptyReferencedCellResolvesToNothing() => WithExcel(sheet =>
        {
            var references = new Dictionary<string, CellReferenceValue>();

            // B1 on the new, empty sheet adds nothing, so the quoted parts join to P_PRICE(), and
            // the dictionary records B1 with an empty value.
            Assert.Equal("P_PRICE()", ExcelFormulaParser.ResolveReferencesAndConcatenation("\"P_PRICE(\"&B1&\")\"", true, references));
            Assert.Equal("", references["B1"].Value);
        });
    }
}
