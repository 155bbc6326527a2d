using System.Collections.Generic;
using System.Linq;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using Xunit;

namespace BelreVo.TaskPane.Panes.Detail.Tests
{
    /// <summary>
    /// The audit of a selected formula as the detail pane's data item, formulas and report sections show it: the
    /// detail service's parts, in depth order with their levels, become the breakdown under the whole formula
    /// (operators split from the labels), the related formulas once each, the secondary items under their headers,
    /// and the first part carrying a detail report gives the report its name and state.
    /// </summary>
    public class AuditDetailTests
    {
        /// <summary>The selected formula, parsed by no host.</summary>
        private class SelectedFormula : BaseFormulaParser
        {
            protected override void Parse() { }
        }

        [Fact]
        public void TheAuditedPartsBecomeTheBreakdownTheRelatedFormulasAndTheReport()
        {
            var report = new Dictionary<string, object> { { "SIDEBAR_HTML_REPORT_NAME", "Estimates" } };
            var info = new AuditInfo
            {
                Formula = "P_PRICE+P_DIVS", Value = "12.5", Operators = new List<string> { "+", "+=" },
                Parts = new List<AuditPart>
                {
                    new AuditPart { Level = 0, AuditLabel = "Price", Value = "10", FqlFormula = "P_PRICE" },
                    new AuditPart { Level = 0, AuditLabel = "+ Dividends", Value = "2.5", FqlFormula = "P_DIVS" },
                    new AuditPart { Level = 1, AuditLabel = "Regular", Value = "2.5", HtmlReportState = report },
                    new AuditPart { Level = 0, AuditLabel = "+ Price", Value = "0", FqlFormula = "P_PRICE" },
                },
                SecondaryItems = new List<AuditControlSecondaryItem>
                {
                    new AuditControlSecondaryItem { IsHeader = true, Text = "Sources" },
                    new AuditControlSecondaryItem { Text = "Annual report", Url = "annual" },
                },
            };

            var audit = new AuditInfoViewModel(info, new SelectedFormula());

            var whole = Assert.IsAssignableFrom<AuditTreeViewModelBase>(audit.AuditBreakdown);
            Assert.Equal(new[] { "P_PRICE+P_DIVS", "12.5" }, new[] { whole.Label, whole.Value });
            var parts = whole.Children.Cast<AuditTreeViewModelBase>().ToList();
            Assert.Equal(new[] { "Price", "Dividends", "Price" }, parts.Select(p => p.Label));
            Assert.Equal(new[] { "", "+", "+" }, parts.Select(p => p.Operator));
            var regular = Assert.IsType<AuditTreeDetailHtmlReportViewModel>(Assert.Single(parts[1].Children));
            Assert.True(regular.IsShowingDetailHtmlReport);
            Assert.Equal("Estimates", audit.HtmlReportName);
            Assert.Same(report, audit.HtmlReportState);

            var related = audit.RelatedFormulas.Children.Cast<RelatedFormulasViewModel>();
            Assert.Equal(new[] { "P_PRICE", "P_DIVS" }, related.Select(f => f.Name));

            var group = Assert.Single(audit.LowerTreeView.Children);
            Assert.Equal("Sources", group.Header);
            Assert.Equal("Annual report", Assert.IsType<AuditControlLowerTreeViewLinkItem>(Assert.Single(group.Children)).Title);
        }
    }
}
