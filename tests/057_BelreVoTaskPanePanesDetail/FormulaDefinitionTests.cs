using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using Xunit;

namespace BelreVo.TaskPane.Panes.Detail.Tests
{
    /// <summary>
    /// The formula definition the detail pane (and the insert pane's definition) shows: a formula's
    /// information becomes a tree of names, each over its definition, with the short description
    /// of a single formula; the formula service says whether definitions come as text.
    /// </summary>
    public class FormulaDefinitionTests
    {
        [Fact]
        public void EachNamedFormulaShowsOnceOverItsDefinition()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            try
            {
                ServiceManager.Reset();
                ServiceManager.GetFormula(new FormulaServiceArgs("price", false, null, false));
                var price = new FormulaInfo { Name = "P_PRICE", Description = "Price", FullDescription = "The closing price.", HasInfo = true };
                var none = new FormulaInfo { Name = "ABS", HasInfo = false };

                var info = new FormulaInfoViewModel(new List<FormulaInfo> { price, none, price });

                Assert.True(info.IsTextDefinitionShown);
                Assert.Equal(string.Empty, info.ShortDescription);
                var root = Assert.IsType<FormulaDefinitionViewModel>(info.Definitions);
                var named = Assert.IsType<FormulaDefinitionViewModel>(Assert.Single(root.Children));
                Assert.Equal("P_PRICE", named.Name);
                var definition = Assert.IsType<FormulaDefinitionViewModel>(Assert.Single(named.Children));
                Assert.Equal("The closing price.", definition.Definition);
                Assert.True(definition.ShouldShowDefinitionFallback);
                Assert.Equal("Price", new FormulaInfoViewModel(new List<FormulaInfo> { price, none }).ShortDescription);
            }
            finally
            {
                StandInSignIn.SignOut();
            }
        }
    }
}
