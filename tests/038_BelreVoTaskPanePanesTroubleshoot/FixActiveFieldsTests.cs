using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Tests
{
    /// <summary>
    /// Fixing corrupted ActiveFields turns Excel's alerts off while it works and gives them back afterwards, also
    /// when a sheet fails (here the format paste, whose clipboard is WPF's, which Mono lacks).
    /// </summary>
    public class FixActiveFieldsTests
    {
        [Fact]
        public void AlertsAreOnAgainAfterTheFixFailsOnASheet() => Sta.Run(() =>
        {
            var excel = new Excel.ApplicationClass();
            Globals.InitializeOfficeApplication(excel);
            excel.Workbooks.Add();
            TreeLogViewModel.Initialize();

            ActionHandlerViewModel.Run("5. Fix Corrupted ActiveFields");

            Assert.Contains("ERROR: Actions.Run exception", TreeLogViewModel.ToString());
            Assert.True(excel.DisplayAlerts);
        });
    }
}
