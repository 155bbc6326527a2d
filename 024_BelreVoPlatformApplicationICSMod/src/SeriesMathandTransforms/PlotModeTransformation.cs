/*
 * Defines the plot-mode transformation: a Transformation whose constructor fills a seven-entry
 * ParameterMap (indices 0 to 6) with default values and sets its name. Two static helpers
 * recognise the current name or the older one, either as an exact name or inside an fql string.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms
{
    public class PlotModeTransformation : Transformation
    {
        public const string PlotModeTransformationName = @"CHART_PLOT_MODE";
        /// <summary>
        /// The older name is still accepted by both helpers, so content that uses either name
        /// counts as a plot-mode transformation.
        /// </summary>
        public const string OldPlotModeTransformationName = @"ICS_PLOT_MODE";

        public const string SourceParam = @"source";
        public const string ModeParam = @"mode";
        public const string IndexValueParam = @"indexValue";
        public const string IndexDateParam = @"indexDate";
        public const string RelativeMethodParam = @"relativeMethod";
        public const string RelativeTickerParam = @"relativeTicker";
        public const string RelativeData = @"relativeData";

        public PlotModeTransformation()
        {
            var innerMap = new ParameterMap();
            // Only source starts empty. The other defaults are var-prefixed placeholders, and
            // varDATAMODE and varRelativeCalcMethod are also the keys that
            // SeriesTransformationsFeature adds to its swap dictionary.
            innerMap.AddParam(0, SourceParam, string.Empty);
            innerMap.AddParam(1, ModeParam, "'varDATAMODE'");
            innerMap.AddParam(2, IndexValueParam, "varINDEX_VALUE");
            innerMap.AddParam(3, IndexDateParam, "'varINDEX_DATE'");
            innerMap.AddParam(4, RelativeMethodParam, "varRelativeCalcMethod");
            innerMap.AddParam(5, RelativeTickerParam, "'varREL_BM'");
            innerMap.AddParam(6, RelativeData, "varREL_DATA");
            ParameterMap = innerMap;
            Name = PlotModeTransformationName;
        }

        public static bool IsPlotModeTransformation(string transformation)
        {
            Contract.Requires(transformation != null);
            return transformation == PlotModeTransformationName || transformation == OldPlotModeTransformationName;
        }

        public static bool ContainsPlotModeTransformation(string fql)
        {
            Contract.Requires(fql != null);
            // This is a substring test, so an fql that contains either name anywhere, even inside
            // a longer word, returns true.
            return fql.Contains(PlotModeTransformationName) || fql.Contains(OldPlotModeTransformationName);
        }
    }
}
