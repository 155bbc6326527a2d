using System.Collections.Generic;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.LorraNexAPI;
using Xunit;

namespace SyneTia.Tests
{
    /// <summary>
    /// The identifier widget and its benchmark menu are WPF; these are the rules their entries rest
    /// on, on the identifier engine's stand-in: which benchmark families the user's access codes
    /// open, benchmark formulas, and identifiers converted to tickers.
    /// </summary>
    public class BenchmarkRulesTests
    {
        [Fact]
        public void TheUsersAccessCodesOpenTheBenchmarkFamilies_AndNothingWhileSignedOut()
        {
            StandInSignIn.SignOut();
            Assert.False(new Utils(new LorraNexAPIClass()).HasCode("00SC"));

            StandInSignIn.SignIn("jdoe", "123456");
            try
            {
                var utils = new Utils(new LorraNexAPIClass());
                Assert.True(utils.HasCode("00SC"));
                Assert.True(utils.HasCode("RT01"));
                Assert.False(utils.HasCode("MSCI"));
                Assert.False(utils.HasCode(""));
            }
            finally
            {
                StandInSignIn.SignOut();
            }
        }

        [Fact]
        public void BenchmarkFormulasAreEvaluated_AndIdentifiersBecomeTickers()
        {
            var utils = new Utils(new LorraNexAPIClass());

            Assert.True(utils.EvaluateFqlFormula("FWC_SEC_NAME()", "ACME-US", out List<string> name));
            Assert.Equal(new[] { "Acme Corporation" }, name);
            Assert.False(utils.EvaluateFqlFormula("", "ACME-US", out List<string> none));
            Assert.Empty(none);
            Assert.False(utils.EvaluateFqlFormula("NO_SUCH_ITEM()", "ACME-US", out List<string> failed));

            Assert.True(utils.ConvertInputIdents(new List<string> { "acme", "GLBX-US", "UNKNOWN" }, false, out List<string> tickers));
            Assert.Equal(new[] { "ACME-US", "GLOBEX-US", "UNKNOWN" }, tickers);
            Assert.True(utils.ConvertInputIdents(new List<string> { "ACME" }, true, out List<string> stripped));
            Assert.Equal(new[] { "ACME" }, stripped);
        }
    }
}
