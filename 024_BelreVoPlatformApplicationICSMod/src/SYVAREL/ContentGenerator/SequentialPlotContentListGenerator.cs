using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
    /// <summary>
    ///     This class is responsible for generating a list of <see cref="PlotContent" />.
    ///     <example>
    ///         An example of directive is a comparison chart with four plots
    ///         where the first plot has price on left axis and EPS on the right,
    ///         <c>// SYVAREL[TEMPLATEPATH="INTERNAL\COMPAREREPORTLEFTRIGHT.XML][DIRECTION=HORIZONTAL][TEMPLATETICKERS=IBM][TEMPLATEITEMS=Compare.SOLUTION.FP(PRICE%2CEPS%2CEPS%2CEPS)][PARAMPLOTS=0]</c>.
    ///         Note that <see cref="HistoricalChartContentGenerator" /> overrides these values.
    ///     </example>
    /// </summary>
    internal static class SequentialPlotContentListGenerator
    {
        private const string PlotPrefix = "P{0}_";
        
        /// <summary>
        ///     The PLOTS key. It requires a numerical value indidicating the
        ///     number of plots that need to be created based on a list of arguments.
        /// </summary>
        public const string NumberOfPlotsKey = "PLOTS";

        /// <summary>
        ///     Extracts the state into a list of plot content
        /// </summary>
        public static IEnumerable<PlotContent> ExtractPlotContentContent(IApplicationState state)
        {
            var numPlots = ExtractNumberOfPlots(state);
            // PLOTS sets how many plots are built; a zero value gives an empty list.
            IList<PlotContent> plotContentList = new List<PlotContent>(numPlots);
            for (var i = 0; i < numPlots; ++i)
            {
                // Each plot i reads its own arguments prefixed "P{i}_".
                var plotPrefix = string.Format(PlotPrefix, i);
                var plotContent = PlotContentGenerator.ExtractPlotContent(state, plotPrefix);
                
                plotContentList.Add(plotContent);
            }

            return plotContentList;
        }

        private static int ExtractNumberOfPlots(IApplicationState state)
        {
            int numPlots;
            // A missing PLOTS value defaults to one plot.
            if (!ContentGeneratorHelpers.TryExtractIntegerProperty(state, NumberOfPlotsKey, out numPlots))
            {
                // When number of plots are not specified, one plot should be created.
                return 1;
            }

            return numPlots;
        }
    }
}
