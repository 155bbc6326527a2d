/*
 * Chart content for historical charts: the plot list plus a date range, frequency and currency
 * taken from directive variables. ExtractVariables, called from the base SetVariables, turns
 * recognised variable keys into those typed fields. It strips the date and frequency keys before
 * the dictionary is stored as Variables. New instances carry HistoricalChartIdentifiers, which add
 * comparison tickers and a nullable graph-all flag to the primary tickers.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Axis;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent
{
    public class HistoricalChartContent : BaseChartContent
    {
        #region Constructors

        public HistoricalChartContent(ChartType chartType, IEnumerable<PlotContent> plots) : base(chartType)
        {
            Contract.Requires(plots != null);

            PlotChildren = plots;
            Identifiers = new HistoricalChartIdentifiers();
        }

        #endregion

        #region Properties

        public readonly IEnumerable<PlotContent> PlotChildren;

        public ContextRelativeDate StartDate;
        public ContextRelativeDate EndDate;
        public FrequencySetting Frequency;
        public CurrencyInfo Currency;

        #endregion

        #region Private Functions

        /// <summary>
        /// Only the keys varSD, varED, varCCY and varFRQ are read, and any other key is left
        /// untouched. For example, given {varSD, varFRQ, X}, StartDate and Frequency are set and
        /// only X remains afterwards.
        /// </summary>
        protected override void ExtractVariables(Dictionary<string, string> variables)
        {
            // Keep track of which ones were consumed to filter from the 'other' variables
            IList<string> delVar = new List<string>();

            foreach (KeyValuePair<string, string> var in variables)
            {
                switch (var.Key)
                {
                    case "varSD":
                        this.StartDate = new ContextRelativeDate(var.Value);
                        delVar.Add("varSD");
                        break;
                    case "varED":
                        this.EndDate = new ContextRelativeDate(var.Value);
                        delVar.Add("varED");
                        break;
                    case "varCCY":
                        this.Currency = new CurrencyInfo(var.Value);
                        break;
                    case "varFRQ":
                        this.Frequency = FrequencySetting.GetOrCreate(var.Value);
                        delVar.Add("varFRQ");
                        break;
                }
            }

            // Removal waits until after the loop so the dictionary is not changed while it is
            // being enumerated.
            foreach (string delKey in delVar)
            {
                variables.Remove(delKey);
            }
        }

        /// <summary>
        /// Each optional field is compared with its default value; the base IsEmpty adds the shared
        /// checks on top of this one.
        /// </summary>
        protected override bool IsChartTypeContentEmpty()
        {
            return !PlotChildren.Any() &&
                StartDate == default(ContextRelativeDate) &&
                EndDate == default(ContextRelativeDate) &&
                Currency == default(CurrencyInfo) &&
                Identifiers == default(ChartIdentifiers);
        }

        #endregion
    }

    public class HistoricalChartIdentifiers : ChartIdentifiers
    {
        public IEnumerable<string> ComparisonTicker;
        public bool? IsGraphAllMode;
    }
}
