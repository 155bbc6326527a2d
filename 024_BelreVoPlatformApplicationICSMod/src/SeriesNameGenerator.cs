/*
 * Produces series names that no series on the chart already uses, by calling a name generator from
 * ICS_State until ICS_Chart.GetSeries returns null for the result. Plain series names come from
 * GetNextSeriesName. Drawing tool names first get a unique plain name and then may be turned into
 * a drawing series name through GetNextDrawingSeriesName, and the result is written back into the
 * drawing data.
 */
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model {
    /// <summary>
    /// Utility class for generating series names
    /// </summary>
    /// <remarks>
    /// Centralize series name generation code into a single file.
    /// </remarks>
    public static class SeriesNameGenerator {
        
        private static bool IsUniqueSeriesName(ICS_Chart chart, string seriesName) {
            Contract.Requires(chart != null);
            Contract.Requires(seriesName != null);

            // A name counts as free only when the chart returns no series for it.
            bool uniqueSeriesName = null == chart.GetSeries(seriesName);
            return uniqueSeriesName;
        }

        /// <summary>
        /// An empty candidate is replaced by a generated name, and alwaysGenerateNewName replaces
        /// even a given one, so the generator can run twice before the loop. The loop then retries
        /// until the name is free: if "Series1" is taken, the generator runs until it yields an
        /// unused name. It ends only when the generator produces such a name.
        /// </summary>
        private static string GenerateUniqueSeriesName(ICS_Chart chart, string potentialFdsChartSeriesName, Func<string> generateNextNameFunc, bool alwaysGenerateNewName) {
            Contract.Requires(chart != null);
            Contract.Requires(potentialFdsChartSeriesName != null);
            Contract.Requires(generateNextNameFunc != null);

            var newSeriesName = potentialFdsChartSeriesName;
            if (string.IsNullOrEmpty(newSeriesName)) {
                newSeriesName = generateNextNameFunc();
            }
            if (alwaysGenerateNewName) {
                newSeriesName = generateNextNameFunc();
            }

            while (!IsUniqueSeriesName(chart, newSeriesName)) {
                newSeriesName = generateNextNameFunc();
            }

            return newSeriesName;
        }

        private static string GenerateDrawingToolFdsChartSeriesNameCandidate(ICS_State state, DrawingTools drawingToolType, string baseFdsChartSeriesName) {
            Contract.Requires(state != null);
            Contract.Requires(baseFdsChartSeriesName != null);

            var drawingBehavior = DrawingToolBehaviors.GetBehavior(drawingToolType);
            // Ticker-based drawings, and drawings not tied to primary series data, get a name
            // derived by the state from the base; the others reuse the base name unchanged.
            return (drawingBehavior.IsTickerBased || !drawingBehavior.RefersToPrimarySeriesData)
                ? state.GetNextDrawingSeriesName(baseFdsChartSeriesName, drawingToolType)
                : baseFdsChartSeriesName;
        }

        public static string GenerateAndInjectUniqueDrawingToolFdsChartSeriesName(ICS_State state, ICS_Chart chart, BaseDrawingData targetDrawingData, bool alwaysGenerateNewName) {
            Contract.Requires(targetDrawingData != null);
            Contract.Ensures(false == string.IsNullOrEmpty(Contract.Result<string>()));

            // The drawing's current name is the first candidate, so a free existing name is kept
            // unless alwaysGenerateNewName is set.
            var baseFdsChartSeriesName = targetDrawingData.Name;
            var drawingToolType = targetDrawingData.ToolType;

            // Each retry first makes a plain name that is unique on the chart, then converts it
            // into a drawing name; the outer loop then checks that converted name for uniqueness
            // as well.
            Func<string> generateNextNameFunc = () => {
                // First Generate a Unique series name in the range of other ChartSeries or ChartDrawings
                // Need to build on-top of that generated name to accurately data accurately display Data for Drawing tools
                var tempSeriesName = GenerateUniqueFdsChartSeriesName(state, chart, string.Empty, alwaysGenerateNewName);

                // Promote the above Name to producing an actual target Drawing series name
                var drawingSeriesName = GenerateDrawingToolFdsChartSeriesNameCandidate(state, drawingToolType, tempSeriesName);
                return drawingSeriesName;
            };

            baseFdsChartSeriesName = GenerateUniqueSeriesName(chart, baseFdsChartSeriesName, generateNextNameFunc, alwaysGenerateNewName);
            // The chosen name is written into the drawing data as well as returned.
            targetDrawingData.Name = baseFdsChartSeriesName;
            return baseFdsChartSeriesName;
        }

        public static string GenerateUniqueFdsChartSeriesName(ICS_State state, ICS_Chart chart, string potentialFdsChartSeriesName, bool alwaysGenerateNewName) {
            Contract.Requires(state != null);
            Contract.Requires(chart != null);
            Contract.Requires(potentialFdsChartSeriesName != null);
            Contract.Ensures(false == string.IsNullOrEmpty(Contract.Result<string>()));

            // The state's next-name method is the retry source, so each failed candidate moves on
            // to the state's next series name.
            Func<string> generateNextNameFunc = state.GetNextSeriesName;

            var newSeriesName = GenerateUniqueSeriesName(chart, potentialFdsChartSeriesName, generateNextNameFunc, alwaysGenerateNewName);

            return newSeriesName;
        }
    }
}
