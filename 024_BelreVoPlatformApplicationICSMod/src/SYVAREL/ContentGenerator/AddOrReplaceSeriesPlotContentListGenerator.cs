using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
    /// <summary>
    ///     This class is responsible for generating a list of <see cref="PlotContent" />.
    ///     <example>
    ///         An example directive is
    ///         <c>// SYVAREL[ACTION=COMPARE][PRIMARY=IBM][ADDSERIES=(PRICE,0)]</c>.
    ///         The resulting SYVAREL content would contain
    ///         one plot with one primary series.
    ///         If the PLOTS argument is not given. The default
    ///         number of plots for <c>ACTION=COMPARE</c> is one.
    ///     </example>
    /// </summary>
    public class AddOrReplaceSeriesPlotContentListGenerator
    {
        /// <summary>
        ///     The ADDSERIES key. It requires a value in the form of
        ///     <c>(Series Indicator,Plot Number)</c>. Multiple ADDSERIES
        ///     can be provided as in, e.g., <c>[ADDSERIES=(PRICE,0)(PRICE,1)]</c>.
        /// </summary>
        public const string AddSeriesKey = "ADDSERIES";

        /// <summary>
        ///     The REPLACESERIES key. It requires a value in the form of
        ///     <c>(Series Indicator,Plot Number,Series Position)</c>. If
        ///     multiple series are given in the ADDSERIES with the same
        ///     plot number, the series position (zero-based index)
        ///     must be given to determine which series to replace.
        /// </summary>
        public const string ReplaceSeriesKey = "REPLACESERIES";

        private readonly IApplicationState _state;

        private AddOrReplaceSeriesPlotContentListGenerator(IApplicationState state)
        {
            Contract.Requires(state != null);

            _state = state;
        }

        /// <summary>
        ///     Aggregates all the series addition/replacement into a list of plot contents.
        /// </summary>
        /// <remarks>
        ///     Throws ArgumentException if the ADDSERIES or REPLACESERIES does not follow the
        ///     supported formatting.
        /// </remarks>
        public static IEnumerable<PlotContent> ExtractPlotContentContent(IApplicationState state)
        {
            Contract.Requires(state != null);
            var generator = new AddOrReplaceSeriesPlotContentListGenerator(state);
            var addedListByPlotNumber = generator.ExtractAddSeries();
            var replacedListByPlotNumber = generator.ExtractReplaceSeries();
            var modifiedListByPlotNumber = generator.ExtractModifiedSeries();

            // If the last ADDSERIES' plot number is smaller than the last REPLACESERIES' plot number,
            // we need to add empty plots in between.
            var plotCountInAddSeries = -1;
            if (replacedListByPlotNumber.Any())
            {
                plotCountInAddSeries = replacedListByPlotNumber.Keys.OrderBy(x => x).Last();
            }

            var plotCountInReplaceSeries = -1;
            if (modifiedListByPlotNumber.Any())
            {
                plotCountInReplaceSeries = modifiedListByPlotNumber.Keys.OrderBy(x => x).Last();
            }

            // If only REPLACESERIES is provided, we addall empty plots so that the series will be
            // replaced.
            // Otherwise, the application will only append the series in the plot
            // with empty positions.
            var emptyGapCount = Math.Max(plotCountInReplaceSeries, plotCountInAddSeries) + 1
                - addedListByPlotNumber.Count;

            for (var i = 0; i < emptyGapCount; ++i)
            {
                addedListByPlotNumber.Add(new List<SeriesContent>());
            }

            // Plot index doubles as the key into both the replace and modify dictionaries, so it
            // must advance once per added list, in order.
            var plotContentIndex = 0;
            var plotContentList = new List<PlotContent>();
            foreach (var addedList in addedListByPlotNumber)
            {
                var result = new PlotContent(addedList);
                Dictionary<int, SeriesContent> replacedSeriesByPosition;
                if (replacedListByPlotNumber.TryGetValue(plotContentIndex, out replacedSeriesByPosition))
                {
                    result.ReplaceSeriesChildren = replacedSeriesByPosition;
                }

                if (modifiedListByPlotNumber.TryGetValue(plotContentIndex, out replacedSeriesByPosition))
                {
                    result.ModifySeriesChildren = replacedSeriesByPosition;
                }

                // Per-plot arguments are read with a "P{index}_" prefix, e.g. P2_ for the third
                // plot.
                var plotPrefix = string.Format(PNumKey, plotContentIndex);
                PlotContentGenerator.ExtractPlotContent(state, plotPrefix, result);

                plotContentList.Add(result);

                ++plotContentIndex;
            }

            // With no ADDSERIES, REPLACESERIES or P0S0_ arguments, a single plot is still produced
            // from the P0_ arguments, so the result is never empty.
            if (!plotContentList.Any())
            {
                var result = PlotContentGenerator.ExtractPlotContent(state, string.Format(PNumKey, 0));
                plotContentList.Add(result);
            }

            return plotContentList;
        }

        // key = plot number
        // value = series extracted 
        private List<List<SeriesContent>> ExtractAddSeries()
        {
            // Index in the outer list is the plot number; a plot may hold several series in
            // directive order.
            var seriesByPlot = new List<List<SeriesContent>>();
            string addSeriesValue;
            if (_state.Read(AddSeriesKey, out addSeriesValue))
            {
                var parsedSeries = ContentGeneratorHelpers.ParseList(addSeriesValue);
                // Values come in (indicator, plot number) pairs, so an odd count cannot be paired.
                if ((parsedSeries.Count % 2) != 0)
                {
                    throw new ArgumentException(string.Format("{0} is not correctly formatted", AddSeriesKey));
                }

                for (var i = 0; i < parsedSeries.Count; i += 2)
                {
                    var plotNumber = NaConvert.Convert<int>(parsedSeries[i + 1]);
                    if (plotNumber == NA.Val)
                    {
                        throw new ArgumentException(string.Format("Plot number {0} is not valid.", parsedSeries[i + 1]));
                    }

                    // Grows the list so plotNumber is a valid index; plots skipped over stay
                    // empty. Example: Count 1 and plot number 3 gives 3 + 1 - 1 = 3 new lists.
                    // When the plot already exists newSize is zero or negative and nothing is
                    // added.
                    var existingNumOfPlots = seriesByPlot.Count;
                    var newSize = plotNumber + 1 - existingNumOfPlots;
                    for (var j = 0; j < newSize; ++j)
                    {
                        seriesByPlot.Add(new List<SeriesContent>());
                    }

                    seriesByPlot[plotNumber].Add(new SeriesContent(parsedSeries[i]));
                }
            }

            return seriesByPlot;
        }

        // key = plot number
        // value = dictionary of series key = position
        //               value = series
        private Dictionary<int, Dictionary<int, SeriesContent>> ExtractReplaceSeries()
        {
            var replacedListByPlot = new Dictionary<int, Dictionary<int, SeriesContent>>();
            string replacedSeriesValue;
            if (_state.Read(ReplaceSeriesKey, out replacedSeriesValue))
            {
                var parsedSeries = ContentGeneratorHelpers.ParseList(replacedSeriesValue);
                // Values come in (indicator, plot number, position) triples.
                if ((parsedSeries.Count % 3) != 0)
                {
                    throw new ArgumentException(string.Format("{0} is not correctly formatted", ReplaceSeriesKey));
                }

                for (var i = 0; i < parsedSeries.Count; i += 3)
                {
                    var plotNumber = NaConvert.Convert<int>(parsedSeries[i + 1]);
                    if (plotNumber == NA.Val)
                    {
                        throw new ArgumentException(string.Format("Plot number {0} is not valid.", parsedSeries[i + 1]));
                    }

                    var seriesPosition = NaConvert.Convert<int>(parsedSeries[i + 2]);
                    if (seriesPosition == NA.Val)
                    {
                        throw new ArgumentException(string.Format("Series number {0} is not valie.", parsedSeries[i + 2]));
                    }

                    Dictionary<int, SeriesContent> seriesAtPosition;
                    if (!replacedListByPlot.TryGetValue(plotNumber, out seriesAtPosition))
                    {
                        seriesAtPosition = new Dictionary<int, SeriesContent>();
                        replacedListByPlot.Add(plotNumber, seriesAtPosition);
                    }

                    // Dictionary.Add throws ArgumentException if the same plot and position are
                    // given twice.
                    seriesAtPosition.Add(
                        seriesPosition,
                        new SeriesContent(parsedSeries[i]));
                }
            }

            return replacedListByPlot;
        }

        // key = plot number
        // value = dictionary of series key = position
        //               value = series
        private Dictionary<int, Dictionary<int, SeriesContent>> ExtractModifiedSeries()
        {
            var replacedListByPlot = new Dictionary<int, Dictionary<int, SeriesContent>>();
            // Only the first series of the first plot can be modified through P0S0_-prefixed
            // arguments.
            var parsedSeries = SeriesContentGenerator.ExtractSeriesContent(_state, P0S0Key);
            if (!parsedSeries.IsEmpty())
            {
                replacedListByPlot.Add(0, new Dictionary<int, SeriesContent>() { { 0, parsedSeries } });
            }
            
            return replacedListByPlot;
        }

        /// <summary>
        /// The P number format
        /// </summary>
        public const string PNumKey = "P{0}_";

        /// <summary>
        /// The first plot and first series
        /// </summary>
        public const string P0S0Key = "P0S0_";

    }
}
