/*
 * Fills FQL templates from a TernarySearchTree of variables with ParseFQLParameters and
 * ReplaceValues, then fetches one filled template through FqlFetcher while signed in. Variables
 * builds the tree from alternating key and value arguments. The fetching test signs in first and
 * signs out in a finally block, so later tests in the Sign-in collection start signed out.
 */
using System.Collections.Generic;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Tests
{
    /// <summary>
    /// A series' formula template filled with its variables, its data mappings and its frequency,
    /// then asked of the stand-in formula server.
    /// </summary>
    [Collection("Sign-in")]
    public class FormulaTests
    {
        /// <summary>
        /// Arguments are read two at a time, key then value, so the count must be even.
        /// </summary>
        private static TernarySearchTree<string> Variables(params string[] pairs)
        {
            var tree = new TernarySearchTree<string>(false);
            for (var i = 0; i < pairs.Length; i += 2)
                tree.Insert(pairs[i], pairs[i + 1]);
            return tree;
        }

        [Fact]
        public void SeriesTemplateIsFilledAndServedAtItsFrequency()
        {
            // varSD is filled from the start-date argument, varEND from the tree and varFRQ from
            // the Monthly setting as M. The empty dictionary supplies no data mappings.
            var fql = FqlUtils.ParseFQLParameters(new Dictionary<string, string>(), Variables("varEND", "20231229"),
                "20230101", "P_PRICE(varSD,varEND,varFRQ)", FrequencySetting.Monthly);
            Assert.Equal("P_PRICE(20230101,20231229,M)", fql);

            StandInSignIn.SignIn("chartuser", "serial1");
            try
            {
                var group = new DataRequestGroup();
                var request = new FqlRequest("ACME-US", fql);
                group.AddRequest(request);
                new FqlFetcher(new DefaultLoggingService()).Execute(group.FqlGroup);
                var monthly = group.GetResult(request);
                Assert.Equal(12, monthly.Count);
                // Twelve monthly points are expected, the last one being 105.18.
                Assert.Equal(105.18, monthly[11]);
            }
            finally
            {
                StandInSignIn.SignOut();
            }
        }

        [Fact]
        public void LongestVariableWinsAndAutomaticFrequencyKeepsTheSeriesOwn()
        {
            // At each position the longest matching key wins, whatever its case. VAR10 becomes B
            // and var1 becomes A. var100 matches var10 and keeps its trailing 0 as B0, and vax
            // matches nothing and stays as it is.
            Assert.Equal("X(B,A,B0,vax)", FqlUtils.ReplaceValues("X(VAR10,var1,var100,vax)", Variables("var1", "A", "var10", "B")));

            // With Automatic, the tree's own varFRQ value D is kept instead of being replaced by a
            // frequency code.
            Assert.Equal("P_PRICE(20230101,20231229,D)", FqlUtils.ParseFQLParameters(new Dictionary<string, string>(),
                Variables("varEND", "20231229", "varFRQ", "D"), "20230101", "P_PRICE(varSD,varEND,varFRQ)", FrequencySetting.Automatic));

            // Substitution continues into replaced text. varREL_DATA expands to a template whose
            // varSD, varFRQ and varBASE are then filled with the start date, M and 100.
            Assert.Equal("P_PRICE(20230101,0,M)/100", FqlUtils.ParseFQLParameters(new Dictionary<string, string>(),
                Variables("varREL_DATA", "P_PRICE(varSD,0,varFRQ)/varBASE", "varBASE", "100"), "20230101", "varREL_DATA", FrequencySetting.Monthly));
        }
    }
}
