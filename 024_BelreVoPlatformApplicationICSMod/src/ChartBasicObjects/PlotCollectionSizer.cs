/*
 * Divides a chart's vertical canvas, the range 0 to 1, among plots by writing each plot's
 * "minYFactor" and "maxYFactor" attributes through the chart wrapper. The constructor splits the
 * given plots into dynamically sized ones, kept in input order, and fixed-size ones whose percents
 * are summed; it also keeps the last fixed-size plot that the selector accepts. The sizing methods
 * give the height left after the fixed percents to the dynamic plots from the top down, then pin
 * that kept fixed plot to the canvas bottom. Other fixed-size plots are not positioned here.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Extensions.FloatExtensions;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects
{
    public class PlotCollectionSizer
    {
        private const float MaxAvailableHeightPercent = 1.0f;
        private const float CanvasTopPosition = 1.0f;
        private const float CanvasBottomPosition = 0.0f;

        private readonly IChartWrapper _targetFdsChart;
        private readonly List<ICS_Plot> _dynamicallySizedPlots;
        /// <summary>
        /// Sum of FixedSizePercent over every plot that does not take part in dynamic sizing;
        /// nothing here stops it from going above 1.
        /// </summary>
        private readonly float _requiredTotalFixedSizeHeightPercent;
        /// <summary>
        /// Stays null when the selector matches no fixed plot; if several match, the later one in
        /// the input wins.
        /// </summary>
        private readonly ICS_Plot _bottomMostFixedSizePlot;

        public PlotCollectionSizer (IEnumerable<ICS_Plot> plots, Predicate<ICS_Plot> bottomMostFixedPlotSelector, IChartWrapper targetFdsChart)
        {
            Contract.Requires (plots != null);
            Contract.Requires (bottomMostFixedPlotSelector != null);
            Contract.Requires (targetFdsChart != null);
            _targetFdsChart = targetFdsChart;
            _dynamicallySizedPlots = new List<ICS_Plot> ();
            float requiredTotalFixedSizeHeightPercent = 0.0f;
            foreach (var plot in plots)
            {
                Plot.PlotSizeDescriptor portionDescriptor = plot.GetPlotSizeDescriptor ();
                if (portionDescriptor.ParticpatesInDynamicSizing)
                {
                    _dynamicallySizedPlots.Add (plot);
                }
                else
                {
                    requiredTotalFixedSizeHeightPercent += portionDescriptor.FixedSizePercent;
                    if (bottomMostFixedPlotSelector (plot))
                    {
                        _bottomMostFixedSizePlot = plot;
                    }
                }
            }
            _requiredTotalFixedSizeHeightPercent = requiredTotalFixedSizeHeightPercent;
        }

        public void SizePlotsBasedOnPlotCount ()
        {
            // Clamped at zero, so fixed plots that ask for more than the whole canvas leave no
            // room rather than a negative height.
            float availableHeightPercent =
                Math.Max (0.0f, MaxAvailableHeightPercent - _requiredTotalFixedSizeHeightPercent);
            var dynamicallySizedPlotCount = _dynamicallySizedPlots.Count;
            float topMostPlotHeightPercent = MaxAvailableHeightPercent;
            // The count picks the top plot's share of the available height: one plot keeps the
            // full 1.0, counts 2 to 5 use the listed shares, and six or more fall through to equal
            // sizing.
            switch (dynamicallySizedPlotCount) {
            case 0: 
                // No plots to size
                return;
            case 2: 
                topMostPlotHeightPercent = 0.75f;
                break;
            case 3: 
                topMostPlotHeightPercent = 0.60f;
                break;
            case 4: 
                topMostPlotHeightPercent = 0.40f;
                break;
            case 5: 
                topMostPlotHeightPercent = 0.32f;
                break;
            default:
                SizeAllPlotsEqually ();
                return;
            }
            // Example with fixed plots totalling 0.2 and three dynamic plots: available is 0.8,
            // the top plot gets 0.60 * 0.8 = 0.48 and spans 0.52 to 1.0, and the other two split
            // 0.32, so they span 0.52 to 0.36 and 0.36 to 0.20.
            topMostPlotHeightPercent *= availableHeightPercent;
            ICS_Plot topMostPlot = _dynamicallySizedPlots.First ();
            float topMostCanvasPositionOffsetPercent = CanvasTopPosition - topMostPlotHeightPercent;
            _targetFdsChart.SetAttribute (topMostPlot.Name, default (SetFlags), "minYFactor", topMostCanvasPositionOffsetPercent);
            _targetFdsChart.SetAttribute (topMostPlot.Name, default (SetFlags), "maxYFactor", CanvasTopPosition);
            float availableHeightPercentForRemainderPlots = availableHeightPercent - topMostPlotHeightPercent;
            // Every other dynamic plot, still in input order, is stacked below the top plot
            // starting at its bottom edge.
            var remainderPlots = _dynamicallySizedPlots.Where (p => !ReferenceEquals (p, topMostPlot));
            SizePlotsEqually (remainderPlots, availableHeightPercentForRemainderPlots,
                (float) topMostCanvasPositionOffsetPercent);
            PositionBottomMostFixedSizePlot ();
        }

        /// <summary>
        /// Splits the available height evenly among all dynamic plots, starting at the canvas top;
        /// with fixed plots totalling 0.25 and three dynamic plots, each gets 0.25, spanning 1.0 to
        /// 0.75, 0.75 to 0.5 and 0.5 to 0.25.
        /// </summary>
        public void SizeAllPlotsEqually ()
        {
            float availableHeightPercent = MaxAvailableHeightPercent - _requiredTotalFixedSizeHeightPercent;
            SizePlotsEqually (_dynamicallySizedPlots, availableHeightPercent, (float) CanvasTopPosition);
            PositionBottomMostFixedSizePlot ();
        }

        private void SizePlotsEqually (IEnumerable<ICS_Plot> plots, float availableHeightPercent,
            float canvasTopPositionOffsetPercent)
        {
            Contract.Requires (plots != null);
            var plotsArray = plots.ToArray ();
            int plotCount = plotsArray.Length;
            // With no plots this division gives an infinite or NaN height, but the loop does not
            // run, so no attributes are written.
            float plotHeightPercent = availableHeightPercent / plotCount;
            for (int i = 0; i < plotCount; i++)
            {
                ICS_Plot plot = plotsArray[i];
                // Each plot starts i heights below the given top, so it begins exactly where the
                // previous plot ended.
                float topPosition = canvasTopPositionOffsetPercent - (i * plotHeightPercent);
                float bottomPosition = topPosition - plotHeightPercent;
                // Snaps a bottom edge that AlmostEqual treats as zero to exactly 0, so float
                // rounding in the repeated subtraction does not leave a sliver at the canvas
                // bottom.
                if (bottomPosition.AlmostEqual (0f))
                {
                    bottomPosition = 0f;
                }

                _targetFdsChart.SetAttribute (plot.Name, default (SetFlags), "minYFactor", bottomPosition);
                _targetFdsChart.SetAttribute (plot.Name, default (SetFlags), "maxYFactor", topPosition);
            }
        }

        private void PositionBottomMostFixedSizePlot ()
        {
            // No fixed plot was selected in the constructor, so there is nothing to pin.
            if (_bottomMostFixedSizePlot == null)
            {
                return;
            }

            PositionFixedSizePlot (_bottomMostFixedSizePlot, CanvasBottomPosition);
        }

        private void PositionFixedSizePlot (ICS_Plot fixedSizePlot, float canvasBottomPositionOffsetPercent)
        {
            Contract.Requires (fixedSizePlot != null);
            // The top edge is the bottom plus the plot's own fixed percent; at bottom 0 with a
            // percent of 0.2, the plot spans 0.0 to 0.2.
            float canvasTopPositionOffsetPercent = canvasBottomPositionOffsetPercent +
                                                   fixedSizePlot.GetPlotSizeDescriptor ().FixedSizePercent;
            _targetFdsChart.SetAttribute (fixedSizePlot.Name, default (SetFlags), "minYFactor", canvasBottomPositionOffsetPercent);
            _targetFdsChart.SetAttribute (fixedSizePlot.Name, default (SetFlags), "maxYFactor", canvasTopPositionOffsetPercent);
        }

        /// <summary>
        /// Acts only when there are exactly two dynamic plots: the first gets 0.35 to 1, which is
        /// 65% of the canvas, and the second gets 0 to 0.35. The values are written as strings, and
        /// fixed-size plots are ignored.
        /// </summary>
        public void TopSizePlot65 ()
        {
            var plotsTopToBottom = _dynamicallySizedPlots;
            if (plotsTopToBottom.Count != 2)
                return;
            _targetFdsChart.SetAttribute (plotsTopToBottom[1].Name, default (SetFlags), "minYFactor", "0");
            _targetFdsChart.SetAttribute (plotsTopToBottom[1].Name, default (SetFlags), "maxYFactor", "0.35");
            _targetFdsChart.SetAttribute (plotsTopToBottom[0].Name, default (SetFlags), "minYFactor", "0.35");
            _targetFdsChart.SetAttribute (plotsTopToBottom[0].Name, default (SetFlags), "maxYFactor", "1");
        }
    }
}
