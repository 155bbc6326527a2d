using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Debug.ViewModel;
using Xunit;

namespace BelreVo.TaskPane.Panes.Debug.Tests
{
    /// <summary>
    /// The debug pane's two logs: the usage events the sidebar logged (the usage log viewer's view
    /// model) and the formula service's requests with their answers (the history the fuel service
    /// log lists, kept once the pane manager enables it).
    /// </summary>
    public class LogTests
    {
        [Fact]
        public void TheLogsListTheSessionsUsageEventsAndFormulaServiceRequests()
        {
            TPLogger.LogSidebarEvent("InsertButtonClicked");

            var usage = new UsageLogViewModel(TPLogger.GetUsageEntries());

            Assert.Contains("ActionID:Sidebar.InsertButtonClicked", usage.Entries.Last(entry => entry.Name == "InsertButtonClicked").Properties);

            StandInSignIn.SignIn("jdoe", "123456");
            try
            {
                ServiceManager.Reset();
                ServiceHistoryLogger.Enable(20);
                ServiceManager.GetFormula(new FormulaServiceArgs("price", false, null, false));

                var record = ServiceHistoryLogger.ServiceHistory.Last();
                Assert.Contains("price", record.Request);
                Assert.Contains("P_PRICE", record.Result.Result);
            }
            finally
            {
                StandInSignIn.SignOut();
            }
        }
    }
}
