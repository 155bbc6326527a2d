using System.Linq;
using System.Threading;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Panes.Detail.Tests
{
    /// <summary>
    /// The detail pane's audit of the selected cell: its =FDS formula parsed as the pane parses it,
    /// its detail asked of the formula service (the stand-in, for the signed-in user, computing it
    /// from the stand-in's prices) in the background, and shown as the data item, the breakdown,
    /// the related formulas and the formula's definition; the company guide for a selected value
    /// that the formula service knows as an identifier.
    /// </summary>
    public class AuditFormulaTests
    {
        [Fact]
        public void ACellsFormulaIsAuditedPartByPart() => Sta.Run(() =>
        {
            StandInSignIn.SignIn("jdoe", "123456");
            ServiceManager.Reset();
            var excel = new Excel.ApplicationClass();
            Globals.InitializeOfficeApplication(excel);
            excel.Workbooks.Add();
            // The parser has Excel evaluate each argument (the custom NA, left out, is empty).
            var cell = ((Excel.Worksheet)excel.ActiveSheet).Range["B2"];
            cell.Formula = "=FDS(\"ACME-US\",\"P_PRICE(0)/P_PRICE_OPEN(0)-1\")";

            var audit = new AuditFormulaViewModel();
            Assert.True(audit.Refresh(new ExcelFormulaParser(cell)));
            // The background fetch sets the data item's flag after the auditable formula's.
            Assert.True(SpinWait.SpinUntil(() => audit.HasDataItemAudit, 10000));

            Assert.True(audit.HasAuditableFormula);
            var info = audit.AuditInfo;
            Assert.Equal("Acme Corporation", info.CompanyName);
            Assert.Equal("Prices", info.Source);
            var whole = Assert.IsAssignableFrom<AuditTreeViewModelBase>(info.AuditBreakdown);
            Assert.Equal("P_PRICE(0)/P_PRICE_OPEN(0)-1", whole.Label);
            var parts = whole.Children.Cast<AuditTreeViewModelBase>().ToList();
            Assert.Equal(new[] { "Closing price", "Opening price", "1" }, parts.Select(p => p.Label));
            Assert.Equal(new[] { "", "/", "-" }, parts.Select(p => p.Operator));
            Assert.Equal(new[] { "105.18", "104.36", "1" }, parts.Select(p => p.Value));
            Assert.Equal(105.18 / 104.36 - 1, double.Parse(whole.Value, System.Globalization.CultureInfo.InvariantCulture), 10);
            Assert.Equal("12/29/2023", info.ReportDate);
            Assert.Equal(new[] { "P_PRICE", "P_PRICE_OPEN" }, info.RelatedFormulas.Children.Cast<RelatedFormulasViewModel>().Select(f => f.Name));

            var definitions = audit.FormulaInfo.Parts.Where(p => p.HasInfo).Select(p => p.Name);
            Assert.Equal(new[] { "P_PRICE", "P_PRICE_OPEN" }, definitions);
            Assert.Equal("P_PRICE(0)/P_PRICE_OPEN(0)-1", audit.FormulaInfo.FormulaTooltip);
        });

        [Fact]
        public void TheCompanyGuideIsOfferedOnlyForAnIdentifierTheFormulaServiceKnows()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            ServiceManager.Reset();
            var guide = new CompanyGuideViewModel();

            Assert.True(guide.Refresh("", "acme"));
            Assert.True(guide.HasCompanyGuideReport);
            Assert.False(guide.Refresh("P_PRICE(0)", "105.18"));
        }
    }
}
