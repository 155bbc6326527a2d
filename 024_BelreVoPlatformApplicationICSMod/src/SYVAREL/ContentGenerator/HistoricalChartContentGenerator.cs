using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
    /// <summary>
    /// This class is responsible for generating a <see cref="HistoricalChartContent"/>
    /// from an instance of applicaiton state which provides an interface to
    /// the application arguments that are in the [ARG=VAL] form.
    /// 
    /// The formatting of the arguments should be in adherance with the 2011 Aug approved SYVAREL
    /// specification documented on the confluence site: SYVAREL Specification.
    /// </summary>
    class HistoricalChartContentGenerator : BaseChartContentGenerator
    {
        /// <summary>
        /// The CURRENCY key. Indicates a temporary currency override.
        /// </summary>
        private const string CurrencyKey = "CURR";


        /// <summary>
        /// Constructor that takes an applicationState parameter.
        /// </summary>
        /// <param name="state"></param>
        internal HistoricalChartContentGenerator(IApplicationState state)
            : base(state)
        {
        }

        /// <summary>
        /// Generates the historical chart content and returns the base chart content object.
        /// </summary>
        /// <returns>Returns the base chart content.</returns>
        protected override BaseChartContent GenerateChartContent(ChartType type)
        {
            var plotContentList = ExtractPlotContents();

            var histChartContent = new HistoricalChartContent(type, plotContentList);

            AddOptionalContent(histChartContent);

            return histChartContent;
        }

        /// <summary>
        /// Given the state object, extracts all plot data and returns it in a list as a single object for all plot contents.
        /// </summary>
        /// <returns>Returns a list of all plot contents.</returns>
        private IEnumerable<PlotContent> ExtractPlotContents()
        {
            // Plot content comes from the shared generator, which builds the plot list the chart
            // is created with.
            return PlotContentListGenerator.ExtractPlotContentContent(State);

        }

        private void AddOptionalContent(HistoricalChartContent chart)
        {
            // Identifiers are filled in place on the chart's own identifiers object.
            ExtractIdentifiers(chart.Identifiers as HistoricalChartIdentifiers);
            ContextRelativeDate startDate, endDate;
            if (TryExtractStartEndDate(out startDate, out endDate))
            {
                chart.StartDate = startDate;
                chart.EndDate = endDate;
            }

            FrequencySetting frequency;
            if (TryExtractFrequency(out frequency))
            {
                chart.Frequency = frequency;
            }

            CurrencyInfo currency;
            if (TryExtractCurrencyInfo(out currency))
            {
                chart.Currency = currency;
            }
        }

        /// <summary>
        /// Given the state object, extracts currency overrides from the state object and returns
        /// the result in the currency param.
        /// </summary>
        /// <param name="currency">An output remeter of type CurrencyInfo.</param>
        /// <returns>Returns true if the data exists else false.</returns>
        private bool TryExtractCurrencyInfo(out CurrencyInfo currency)
        {
            currency = null;
            string curr;
            if (State.Read(CurrencyKey, out curr))
            {
                currency = new CurrencyInfo(curr);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Given an instance of IApplicationState, extracts identifier information about the chart.
        /// </summary>
        private void ExtractIdentifiers(HistoricalChartIdentifiers ids)
        {
            string identifierValue;
            object[] activePortfolioValue;
            // Explicit identifiers take precedence, and the active portfolio is used only when
            // they are absent; invalid portfolio symbols are dropped.
            if (State.Read(IdentifierKey, out identifierValue))
            {
                ids.PrimaryTickers = ContentGeneratorHelpers.ParseList(identifierValue);
            }
            else if (State.Read(ActivePortfolioKey, out activePortfolioValue))
            {
                ids.PrimaryTickers = SymbolServiceBase.TrimDownInvalidSymbols(activePortfolioValue.Select(obj => (string)obj));
            }

            if (State.Read(ComparisonKey, out identifierValue))
            {
                ids.ComparisonTicker = ContentGeneratorHelpers.ParseList(identifierValue);
            }

            bool isGraphAllMode;
            // Graph-all mode is changed only when the argument is present, otherwise the default
            // is kept.
            if (ContentGeneratorHelpers.TryExtractBooleanProperty(State, GraphAllModeKey, out isGraphAllMode))
            {
                ids.IsGraphAllMode = isGraphAllMode;
            }
        }
    }
}
