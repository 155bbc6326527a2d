using System;
using System.Globalization;
using System.Reflection;
using System.Threading;
using BelreVo.Utilities.Office.Excel;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.BralaFen.CoiHook.Tests
{
    /// <summary>
    /// The autocomplete window's cell reference picker (WinForms) on the stand-in Excel. The window,
    /// its view model and the web-app loader are WPF, which does not run here (README).
    /// </summary>
    public class CellRefPickerTests
    {
        [Fact]
        public void ThePickerShowsTheCellSelectedInExcelAndGivesItOnOk()
        {
            var excel = new Excel.Application();
            excel.Workbooks.Add();
            ((Excel.Worksheet)excel.ActiveSheet).Range["C4"].Select();

            using (var picker = new AutocompleteCellRefPicker(new ExcelApplication(excel)))
            {
                Assert.Equal("[Book1]Sheet1!C4", picker.Controls.Find("QAtxtCellRef", true)[0].Text);

                typeof(AutocompleteCellRefPicker).GetMethod("OkButton_Click", BindingFlags.Instance | BindingFlags.NonPublic)
                    .Invoke(picker, new object[] { picker, EventArgs.Empty });
                Assert.Equal("[Book1]Sheet1!C4", picker.SelectionResult);
            }
        }
    }

    /// <summary>
    /// The window size the page sends, read on a host whose culture writes decimals with a comma.
    /// </summary>
    public class WindowResizeDataTests
    {
        [Fact]
        public void AFractionalSizeFromThePageIsReadWithADotOnACommaDecimalCulture()
        {
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                Assert.Equal(420.5, new WindowResizeData(new object[] { "300", "420.5" }).Width);
                Assert.Equal(420.5, new WindowResizeData(new object[] { 300L, 420.5 }).Width);
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }
}
