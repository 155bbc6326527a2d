using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using Xunit;

namespace BelreVo.TaskPane.Panes.Insert.Tests
{
    /// <summary>
    /// An output's FQL read back to be edited, as the edit pane reads it: the formula service (the
    /// stand-in, for the signed-in user) parses it into the formula's name and arguments, and
    /// says which codes are formulas, their definitions then cached by the pane.
    /// </summary>
    public class FormulaReadBackTests
    {
        public FormulaReadBackTests()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            ServiceManager.Reset();
        }

        [Fact]
        public void AnOutputsFqlGivesItsFormulaAndArguments()
        {
            var fql = new FqlFormula("price(0,-1Y,\"M,Q\") Z", "price(0,-1Y,\"M,Q\") Z", false);

            Assert.True(fql.IsValid);
            Assert.Equal("P_PRICE", fql.FormulaName);
            Assert.Equal(new[] { "0", "-1Y", "\"M,Q\"" }, fql.ArgumentList.Select(a => a.Value));
            Assert.False(new FqlFormula("NO_SUCH_CODE(1)", "NO_SUCH_CODE(1)", false).IsValid);
        }

        [Fact]
        public void CodesAreValidatedAndTheirDefinitionsCached()
        {
            Assert.Equal(new[] { true, false, false }, FormulaFactory.Validate(new List<string> { "P_VOLUME", "NO_SUCH_CODE", "12" }, false));
            Assert.True(FormulaFactory.IsFormulaInCache("P_VOLUME", false));
        }
    }
}
