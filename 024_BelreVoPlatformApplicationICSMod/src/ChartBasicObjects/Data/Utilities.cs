using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
    /// <summary>
    /// Helper class implementing business logic
    /// </summary>
    public static class Utilities
    {
        /// <summary>
        /// List of variables supported by ICS_Builder
        /// Exists only to support remove variables while active templates are built with DA_UI
        /// </summary>
        private static HashSet<string> VariablesList = new HashSet<string>
        {
            "varID",
            "varID_NAME",
            "varREL_BM",
            "varREL_BM_NAME",
            "varED",
            "varSD",
            "varZOOM_ED",
            "varZOOM_SD",
            "varFRQ",
            "varCCY",
            "varCAL",
        };

        /// <summary>
        /// Substitudes parameters placeholder in FQC string with actual values
        /// </summary>
        /// <param name="fql">The FQC expr.</param>
        /// <param name="para">The data source, where values are taken.</param>
        /// <param name="removeNonReplacedVariables">The flag to delete non replaced variables from string</param>
        /// <returns>Resulting FQC expr.</returns>
        public static string ParseFqlParameters(string fql, DataSourceParameter para, bool removeNonReplacedVariables = false)
        {
            // Copied so the fixed entries below override caller variables of the same name without
            // changing para.Variables.
            var variables = para.Variables.ToDictionary(x => x.Key, x => x.Value);
            variables["varCCY"] = para.Currency;
            variables["varED"] = para.EndDate.GetFqlCompliantString();
            variables["varSD"] = para.StartDate.GetFqlCompliantString();
            variables["varFRQ"] = para.Frequency.ResolvedId;
            variables["varUpColor"] = FdsChartUtilities.ColorToFdsChartAttributeValue(para.ColorParams.UpColor).ToString();
            variables["varDownColor"] = FdsChartUtilities.ColorToFdsChartAttributeValue(para.ColorParams.DownColor).ToString();
            variables["varNeutralColor"] = FdsChartUtilities.ColorToFdsChartAttributeValue(para.ColorParams.NeutralColor).ToString();
            variables["varActColor"] = FdsChartUtilities.ColorToFdsChartAttributeValue(para.ColorParams.ActualColor).ToString();
            variables["varEstColor"] = FdsChartUtilities.ColorToFdsChartAttributeValue(para.ColorParams.EstimatesColor).ToString();

            // Copied so the parser cannot change para.DataMapping.
            var mapping = para.DataMapping.ToDictionary(x => x.Key, x => x.Value);
            // The start date given to the parser can differ from varSD, which always holds the
            // unadjusted start date.
            var startDate = AdjustStartDate(para.StartDate, para.EndDate);

            TernarySearchTree<string> varTst = new TernarySearchTree<string>(false, variables);

            var parsed = FqlUtils.ParseFQLParameters(mapping, varTst, startDate, fql, para.Frequency);
            if (removeNonReplacedVariables)
            {
                // Second pass maps every known builder variable to an empty string, so
                // placeholders the first pass left behind are removed from the text; color
                // variables are not in this list and stay.
                var allVariablesTst = new TernarySearchTree<string>(false, VariablesList.ToDictionary(x => x, x => string.Empty));
                parsed = FqlUtils.ParseFQLParameters(mapping, allVariablesTst, startDate, parsed, para.Frequency);
            }

            return parsed;
        }

        /// <summary>
        /// FQL parsing wrapper for generating XML.
        /// </summary>
        /// <param name="fqls">The FQL definition.</param>
        /// <param name="para">data source to extract the parameters from.</param>
        /// <returns>Resulting FQL.</returns>
        public static FqlDataItemDefinitions ParseFqlDefinitions(FqlDataItemDefinitions fqls, DataSourceParameter para)
        {
            // Both axes use the same parameters; the cache time is carried over unchanged.
            var xExpr = ParseFqlParameters(fqls.X.FqlCode, para, false);
            var yExpr = ParseFqlParameters(fqls.Y.FqlCode, para, false);

            return new FqlDataItemDefinitions(xExpr, yExpr, fqls.CacheTime);
        }

        /// <summary>
        /// Adjusts start date between passed value and NOW.
        /// </summary>
        /// <param name="sd">The sd.</param>
        /// <param name="ed">The ed.</param>
        /// <returns>The adjusted date.</returns>
        public static string AdjustStartDate(ContextRelativeDate sd, ContextRelativeDate ed)
        {
            Contract.Requires(sd != null);
            Contract.Requires(ed != null);

            string startDateToUse;

            // Only an end date of RT_AsOf triggers rebasing of the start date.
            var isNowAsEndDate = ed.DateEnum == ContextRelativeDateEnum.Latest;

            if (!isNowAsEndDate)
            {
                // IMPORTANT: End date is NOT overwritten by the RT_AsOf;
                // on charts with both dates are relative, the sd remains that as it is still yesterday, and ed is now.
                startDateToUse = sd.GetFqlCompliantString();
                return startDateToUse;
            }

            ContextRelativeDate tempSd;
            // If rebasing fails, the start date is used as given.
            if (DateParsingUtilities.TryRebaseRelativeDateToNow(sd, out tempSd))
            {
                // NOTE: It is the role of Date parser to figure out the rebased start date,
                // and make sure it is done right, including holidays, weekends etc., rather than adding a day.
                startDateToUse = tempSd.GetFqlCompliantString();
                return startDateToUse;
            }

            startDateToUse = sd.GetFqlCompliantString();
            return startDateToUse;
        }

        /// <summary>
        /// Resolves the FQL code and substitute variables.
        /// </summary>
        /// <param name="variblesToSwap">The variables to swap.</param>
        /// <param name="substituted">The original value to be substituted into.</param>
        /// <returns>The resolved FQL code and substituted variables.</returns>
        public static string ResolveFqlFAndSubstituteVaribles(IDictionary<string, string> variblesToSwap, string substituted)
        {
            Contract.Requires(variblesToSwap != null);

            // Unlike ParseFqlParameters, only the given variables are substituted; no mapping or
            // dates are applied.
            var varTsts = new TernarySearchTree<string>(false, variblesToSwap);
            var formulaFromInput = FqlUtils.ReplaceValues(substituted, varTsts);
            return formulaFromInput;
        }
    }
}
