/*
 * Two tests for the cell picker's pieces. BrowserFunctionArgumentsParser.Parse is expected to
 * deserialize the first argument's JSON into the requested type and return null for malformed JSON
 * or an empty argument array. Inside Sta.Run, a CellRefReturn is built over A1:A3 with A2 left
 * blank, and the test checks its address, which cells appear in Values and the property names in
 * its JSON.
 */
using System;
using BelreVo.Utilities.Office.Excel;
using Newtonsoft.Json;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Panes.CloudRefresh.Tests
{
    /// <summary>
    /// The cloud-refresh pane's cell picker: the page's request is read from its JSON argument, and
    /// the picked range goes back with its full address, the workbook and its cells' values.
    /// </summary>
    public class CellRefPickerTests
    {
        /// <summary>
        /// Property names match the JSON keys in the test string.
        /// </summary>
        private class PickerInput
        {
            public bool UseRangeSelection { get; set; }
            public string Title { get; set; }
        }

        [Fact]
        public void ThePagesArgumentIsReadFromItsJsonAndABadOneGivesNothing()
        {
            var input = BrowserFunctionArgumentsParser.Parse<PickerInput>(new object[] { "{\"UseRangeSelection\":true,\"Title\":\"Pick\"}" });
            Assert.True(input.UseRangeSelection);
            Assert.Equal("Pick", input.Title);

            Assert.Null(BrowserFunctionArgumentsParser.Parse<PickerInput>(new object[] { "{not json" }));
            // No arguments at all is treated like a bad argument.
            Assert.Null(BrowserFunctionArgumentsParser.Parse<PickerInput>(new object[0]));
        }

        [Fact]
        public void ThePickedRangeGoesBackWithItsNonEmptyCells() => Sta.Run(() =>
        {
            var app = new Excel.ApplicationClass();
            app.Workbooks.Add();
            var sheet = (Excel.Worksheet)app.ActiveSheet;
            sheet.Range["A1"].Value2 = "ACME-US";
            // A2 stays empty, so a Values count of 2 means blank cells are left out.
            sheet.Range["A3"].Value2 = 12.5;

            var result = new CellRefReturn(new ExcelApplication(app), "A1:A3");
            var json = JsonConvert.SerializeObject(result);

            Assert.Equal(new ExcelApplication(app).GetFullAddressFromLocalAddress("A1:A3"), result.Address);
            Assert.Equal(2, result.Values.Count);
            Assert.Contains("ACME-US", result.Values.Values);
            // The serialized names are lower camel case.
            Assert.Contains("\"address\":", json);
            Assert.Contains("\"workbookPath\":", json);
        });
    }
}
