using System.Collections.Generic;
using System.Linq;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using Xunit;

namespace BelreVo.TaskPane.Panes.Insert.Tests
{
    /// <summary>
    /// The definition the insert pane shows for the one formula selected: its sources, and a custom formula's
    /// description read as titled values ending in its calculation; any other formula's description stays as
    /// written, or as its segments where it has them.
    /// </summary>
    public class FormulaDescriptionTests
    {
        [Fact]
        public void ACustomFormulasDescriptionBecomesItsTitledValuesAndCalculation()
        {
            var custom = new FormulaDefinitionViewModel(new Formula
            {
                Name = "MY_MARGIN", IsCustom = true, Sources = new List<string> { "Personal", "Client" },
                FullDescription = "Unit: USD\nPeriod: Q: quarterly\nno title here\nCalculation: P_SALES - P_COST",
            }).FormulaDescription;

            Assert.True(custom.HasRichDescription);
            Assert.Equal(new[] { "Personal, Client", "USD", "Q: quarterly" }, custom.Definitions.Select(pair => pair.Value));
            Assert.Equal(new[] { "Unit:", "Period:" }, custom.Definitions.Skip(1).Select(pair => pair.Title));
            Assert.Equal("P_SALES - P_COST", custom.Calculation.Value);
            Assert.False(custom.ShouldShowFlatDescription);

            var plain = new FormulaDefinitionViewModel(new Formula { Name = "P_PRICE", FullDescription = "The closing price." }).FormulaDescription;
            Assert.True(plain.ShouldShowFlatDescription);
            Assert.Equal("The closing price.", plain.FlatDescription);
            Assert.True(plain.Definitions.Single().IsEmpty);
        }
    }
}
