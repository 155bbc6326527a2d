using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using Xunit;

namespace BelreVo.TaskPane.Panes.Detail.Tests
{
    /// <summary>
    /// The related formulas tree of the detail pane, expanded as a whole as the audit opens it.
    /// </summary>
    public class RelatedFormulasTests
    {
        [Fact]
        public void ExpandingTheTreeExpandsEveryLevelBelowIt()
        {
            var root = new RelatedFormulasViewModel(true, new AuditPart());
            var price = new RelatedFormulasViewModel(root, false, new AuditPart { FqlFormula = "P_PRICE" });
            var volume = new RelatedFormulasViewModel(price, false, new AuditPart { FqlFormula = "P_VOLUME" });

            root.ExpandChildren(true);

            Assert.True(price.IsExpanded);
            Assert.True(volume.IsExpanded);
        }
    }
}
