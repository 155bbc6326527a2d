namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
    using System;
    using System.Linq;
    using BelreVo.Platform.ApplicationInterface;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
    using BelreVo.Platform.Application.ICS.Model.Services;
    using BelreVo.Platform.Application.ICS.General;

    /// <summary>
    /// Provides mechanism to generate the Spread Chart content from a given state.
    /// </summary>
    internal class SpreadChartContentGenerator : BaseChartContentGenerator
    {
        /// <summary>
        /// The spread option key
        /// </summary>
        private const string SpreadOptionKey = "SPREADOPTION";

        /// <summary>
        /// Initializes a new instance of the <see cref="SpreadChartContentGenerator" /> class.
        /// </summary>
        /// <param name="state">The state.</param>
        internal SpreadChartContentGenerator(IApplicationState state)
            : base(state)
        {
        }

        /// <summary>
        /// Creates the type of the chart content.
        /// </summary>
        /// <param name="type">The type.</param>
        /// <returns> the Base chart content</returns>
        protected override BaseChartContent GenerateChartContent(ChartType type)
        {
            var spread = new SpreadChartContent(type);
            this.AddOptionalContent(spread);

            return spread;
        }

        /// <summary>
        /// Adds the optional content.
        /// </summary>
        /// <param name="chart">The chart.</param>
        private void AddOptionalContent(SpreadChartContent chart)
        {
            SpreadOption spreadOption;
            if (this.TryExtractSpreadOption(out spreadOption))
            {
                chart.SpreadOption = spreadOption;
            }

            ContextRelativeDate startDate;
            ContextRelativeDate endDate;
            if (this.TryExtractStartEndDate(out startDate, out endDate))
            {
                chart.StartDate = startDate;
                chart.EndDate = endDate;
            }

            FrequencySetting frequency;
            if (this.TryExtractFrequency(out frequency))
            {
                chart.Frequency = frequency;
            }

            this.ExtractIdentifiers((SpreadChartIdentifiers)chart.Identifiers);
        }

        /// <summary>
        /// Extracts the spread option.
        /// </summary>
        /// <param name="option">The option.</param>
        /// <returns>
        /// True if parsed; otherwise, False
        /// </returns>
        private bool TryExtractSpreadOption(out SpreadOption option)
        {
            // The out value is only defined on success; Across is a placeholder that the caller
            // never reads when nothing is found.
            option = SpreadOption.YieldWorst;

            string spreadOption;

            // SPREADOPTION short var value
            if (this.State.Read(SpreadOptionKey, out spreadOption))
            {
                SpreadOption type;
                // The SPREADOPTION value must match an enum description exactly; no case folding
                // is applied here, unlike the add-series type.
                if (!Core.EnumExtensionMethods.TryGetEnumFromDescription(typeof(SpreadOption), spreadOption, out type))
                {
                    throw new ArgumentException(string.Format("{0} {1} is incorrect.", SpreadOptionKey, spreadOption));
                }

                option = type;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Extracts the Identifiers from state
        /// </summary>
        /// <param name="ids">The ids.</param>
        private void ExtractIdentifiers(SpreadChartIdentifiers ids)
        {
            string result;
            // An explicit identifier list takes precedence; the active portfolio is consulted only
            // when it is missing.
            if (this.State.Read(IdentifierKey, out result))
            {
                ids.PrimaryTickers = ContentGeneratorHelpers.ParseList(result);
            }
            else 
            {
                object[] portfolio;
                if (this.State.Read(ActivePortfolioKey, out portfolio))
                {
                    // Portfolio entries are cast to string, so a non-string element throws;
                    // invalid symbols are then removed.
                    ids.PrimaryTickers = SymbolServiceBase.TrimDownInvalidSymbols(portfolio.Select(obj => (string)obj));
                }
            }

            if (this.State.Read(ComparisonKey, out result))
            {
                ids.ComparisonTicker = result;
            }

            bool value;
            // GraphAllMode is set only when the key holds a parsable boolean, otherwise the
            // identifiers keep their default.
            if (ContentGeneratorHelpers.TryExtractBooleanProperty(this.State, GraphAllModeKey, out value))
            {
                ids.IsGraphAllMode = value;
            }
        }
    }
}
