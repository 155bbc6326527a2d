using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Tests
{
    /// <summary>
    /// The pane's optimizer finds the =FDS formulas of a sheet that differ only in their last argument
    /// and lists them when they stand in blocks of cells that could each be one array; the list's link
    /// selects the blocks.
    /// </summary>
    public class OptimizerTests
    {
        [Fact]
        public void TheBlocksOfLikeFdsFormulasAreListedAndTheirLinkSelectsThem() => Sta.Run(() =>
        {
            var excel = new Excel.ApplicationClass();
            Globals.InitializeOfficeApplication(excel);
            excel.Workbooks.Add();
            var sheet = (Excel.Worksheet)excel.ActiveSheet;
            foreach (var (address, day) in new[] { ("A1", 0), ("A2", -1), ("A3", -2), ("C5", -3), ("C6", -4), ("E9", -5) })
                sheet.Range[address].Formula = "=FDS(\"ACME-US\",\"P_PRICE(" + day + ")\")";
            TreeLogViewModel.Initialize();

            OptimizerHandlerViewModel.Run("Search for formulas that can be combined into arrays");
            Assert.Contains("=FDS(\"ACME-US\",\"P_PRICE ...", TreeLogViewModel.ToString());

            OptimizerHandlerViewModel.SelectArrayCandidatesInWrkSht("Sheet1:=FDS(\"ACME-US\",\"P_PRICE ...");
            Assert.Equal("$A$1:$A$3,$C$5:$C$6", (string)((Excel.Range)excel.Selection).Address);
        });
    }
}
