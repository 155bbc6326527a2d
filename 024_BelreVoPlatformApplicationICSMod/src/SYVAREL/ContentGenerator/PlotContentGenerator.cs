/*
 * Builds a PlotContent from application state keys that share a plot prefix such as "P1_".
 * Plot-level keys use the prefix as given (for example "P1_PMODE"). Series keys use the prefix
 * without its trailing underscores plus "S{n}_". Series are read first to construct the plot.
 * Optional attributes and data mode are then read and assigned only when their keys exist. The
 * data mode comes from PMODE, from PMODE_OPT options and from a relative identifier taken from
 * either the global REL_ID key or the prefixed REL_ID key, and the mode text is mapped to
 * ChartDefault, Relative or Absolute settings.
 */
namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Model.ChartTypes;
    using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
    using BelreVo.Platform.ApplicationInterface;
    using BelreVo.Utilities.Atlas;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Globalization;
    using System.Linq;

    /// <summary>
    /// Provides method to generate the PlotContent for the given PlotPrefix.
    /// </summary>
    internal class PlotContentGenerator
    {
        /// <summary>
        /// The attributes key.
        /// </summary>
        private const string AttributeKey = "ATTRIBUTES";

        /// <summary>
        /// The data mode key.
        /// </summary>
        private const string DataModeKey = "PMODE";

        /// <summary>
        /// The plot mode options key.
        /// </summary>
        private const string PlotModeOptionsKey = "PMODE_OPT";

        /// <summary>
        /// The relative identifier key.
        /// </summary>
        private const string RelativeIdentifierKey = "REL_ID";

        /// <summary>
        /// The date key.
        /// </summary>
        private const string DateKey = "DATE";

        /// <summary>
        /// The value key.
        /// </summary>
        private const string ValueKey = "VAL";

        /// <summary>
        /// The value identifier key.
        /// </summary>
        private const string ValueIdKey = "VAL_ID";

        /// <summary>
        /// The primary identifier key.
        /// </summary>
        private const string PrimaryIdKey = "PRIMARY";

        /// <summary>
        /// The state
        /// </summary>
        private readonly IApplicationState _state;

        /// <summary>
        /// The plot argument
        /// </summary>
        private readonly string _plotArgument;

        /// <summary>
        /// The plot prefix
        /// </summary>
        private readonly string _plotPrefix;

        /// <summary>
        /// Initializes a new instance of the <see cref="PlotContentGenerator" /> class.
        /// </summary>
        /// <param name="state">The state.</param>
        /// <param name="plotPrefix">The plot prefix.</param>
        private PlotContentGenerator(IApplicationState state, string plotPrefix)
        {
            Contract.Requires(state != null);
            Contract.Requires(!string.IsNullOrEmpty(plotPrefix));

            _state = state;
            // _plotArgument keeps the prefix exactly as given and serves as a format for
            // plot-level keys: "P1_" gives "P1_{0}" and then "P1_PMODE". _plotPrefix drops every
            // trailing underscore, so "P1_" and "P1__" both become "P1"; it is used for series
            // keys and in error messages.
            _plotArgument = plotPrefix + "{0}";
            _plotPrefix = plotPrefix.TrimEnd('_');
        }

        /// <summary>
        /// Extracts the plot content.
        /// </summary>
        /// <param name="state">The state.</param>
        /// <param name="plotPrefix">The plot prefix.</param>
        /// <returns>The PlotContent</returns>
        public static PlotContent ExtractPlotContent(IApplicationState state, string plotPrefix)
        {
            // Series are collected to construct the plot. AddOptionalContent then sets Attributes
            // and PlotDataMode only when their keys are found, so missing keys leave PlotContent's
            // own values.
            var generator = new PlotContentGenerator(state, plotPrefix);
            var plot = new PlotContent(generator.ExtractSeriesContentList());
            generator.AddOptionalContent(plot);

            return plot;
        }

        /// <summary>
        /// Extracts the optional plot content and adds to plot.
        /// </summary>
        /// <param name="state">The state.</param>
        /// <param name="plotPrefix">The plot prefix.</param>
        /// <param name="plot">The plot.</param>
        public static void ExtractPlotContent(IApplicationState state, string plotPrefix, PlotContent plot)
        {
            // The plot's existing series are left as they are; only attributes and data mode found
            // under this prefix overwrite the plot's values.
            var generator = new PlotContentGenerator(state, plotPrefix);
            generator.AddOptionalContent(plot);
        }

        /// <summary>
        /// Extracts the series content list.
        /// </summary>
        /// <returns>List of Series Content.</returns>
        private IEnumerable<SeriesContent> ExtractSeriesContentList()
        {
            // Series keys use the trimmed prefix with no underscore before the S: prefix "P1_"
            // gives "P1S0_", "P1S1_" and so on, so a formula is read from "P1S0_FORMULA".
            var argumentStart = _plotPrefix + "S{0}_";
            IList<SeriesContent> series = new List<SeriesContent>();

            string arg;
            var count = 0;
            var formatArgument = string.Format(argumentStart, count);

            // Read is used only as an existence test on FORMULA or TYPE, and indices must run on
            // from zero. With S0 and S1 present and S2 missing, two series are returned and S3 is
            // never looked at. A key present with a blank value still counts, and
            // SeriesContentGenerator then returns an empty SeriesContent for it.
            while (_state.Read(formatArgument + SeriesContentGenerator.FormualKey, out arg) || _state.Read(formatArgument + SeriesContentGenerator.TypeIdKey, out arg))
            {
                var serie = SeriesContentGenerator.ExtractSeriesContent(_state, formatArgument);
                series.Add(serie);

                count++;
                formatArgument = string.Format(argumentStart, count);
            }

            return series;
        }

        /// <summary>
        /// Adds the Attributes and Plot Data Mode to the Optional Content Values.
        /// </summary>
        /// <param name="plot">The plot.</param>
        private void AddOptionalContent(PlotContent plot)
        {
            Dictionary<string, string> attributes;
            if (TryExtractAttributes(out attributes))
            {
                plot.Attributes = attributes;
            }

            PlotDataModeInfo pMode;
            if (TryExtractPlotDataModeInfo(out pMode))
            {
                plot.PlotDataMode = pMode;
            }
        }

        /// <summary>
        /// Attempts to extract the attributes from the state.
        /// </summary>
        /// <param name="attrs">The attrs.</param>
        /// <returns>
        /// True if parsed; otherwise, False.
        /// </returns>
        private bool TryExtractAttributes(out Dictionary<string, string> attrs)
        {
            attrs = null;
            string attr;
            //// Term without the order argument to find
            if (_state.Read(string.Format(_plotArgument, AttributeKey), out attr))
            {
                // The second argument is the message used when the text cannot be parsed into
                // key/value pairs.
                attrs = ContentGeneratorHelpers.ParseKeyValuePairs(attr, string.Format("Attributes of {0} are incorrectly formatted.", _plotPrefix));
                return true;
            }

            return false;
        }

        /// <summary>
        /// Attempts to extract the plot data mode.
        /// </summary>
        /// <param name="plotInfo">The plot information.</param>
        /// <returns>
        /// True if parsed; otherwise, False.
        /// </returns>
        private bool TryExtractPlotDataModeInfo(out PlotDataModeInfo plotInfo)
        {
            string pMode;
            var options = new Dictionary<string, string>();
            bool containsRelativeInfo = false;

            // A PMODE key counts even with a blank value. A blank mode then reaches
            // CreatePlotDataModeInfo and yields the default, or Absolute for P0.
            if (_state.Read(string.Format(_plotArgument, DataModeKey), out pMode))
            {
                containsRelativeInfo = true;
            }

            string securityRelativeIdentifier;
            // REL_ID is read without the plot prefix, so it applies to every plot. It forces mode
            // REL, overriding any PMODE value read just above.
            if (_state.Read(RelativeIdentifierKey, out securityRelativeIdentifier))
            {
                containsRelativeInfo = true;
                pMode = "REL";
            }

            if (containsRelativeInfo)
            {
                string pModeOptions;
                var plotModeOptionsArgument = string.Format(_plotArgument, PlotModeOptionsKey);
                // Options come from the plot's PMODE_OPT value, for example "P1_PMODE_OPT".
                // Without it the dictionary stays empty and CreatePlotDataModeInfo falls back to
                // its defaults.
                if (_state.Read(plotModeOptionsArgument, out pModeOptions))
                {
                    options = ContentGeneratorHelpers.ParseKeyValuePairs(pModeOptions, string.Format("{0} are incorrectly formatted.", plotModeOptionsArgument));
                }

                string securityRelativeId;
                var relativeArg = string.Format(_plotArgument, RelativeIdentifierKey);
                _state.Read(relativeArg, out securityRelativeId);
                // The global REL_ID and the plot-level key, such as "P1_REL_ID", cannot both carry
                // non-blank text.
                if (!string.IsNullOrWhiteSpace(securityRelativeIdentifier) &&
                    !string.IsNullOrWhiteSpace(securityRelativeId))
                {
                    throw new ArgumentException(string.Format("'{0}': Both REL_ID and {1} cannot be specified.", _plotPrefix, relativeArg));
                }

                // The identifier that is set is stored under the prefixed key, which is where
                // CreatePlotDataModeInfo looks it up. Dictionary.Add throws if PMODE_OPT already
                // supplied that same key.
                if (!string.IsNullOrWhiteSpace(securityRelativeId))
                {
                    options.Add(relativeArg, securityRelativeId);
                }
                else if (!string.IsNullOrWhiteSpace(securityRelativeIdentifier))
                {
                    options.Add(relativeArg, securityRelativeIdentifier);
                }

                plotInfo = CreatePlotDataModeInfo(options, pMode);
                return true;
            }

            // When neither PMODE nor REL_ID is present, the caller leaves the plot's PlotDataMode
            // untouched.
            plotInfo = null;
            return false;
        }

        /// <summary>
        /// Creates the plot information plot data.
        /// </summary>
        /// <param name="plotOptions">The plot options.</param>
        /// <param name="pMode">The p mode.</param>
        /// <returns> Plot Data Mode Info </returns>
        private PlotDataModeInfo CreatePlotDataModeInfo(Dictionary<string, string> plotOptions, string pMode)
        {
            Contract.Requires(plotOptions != null);

            // This starting value is returned when the mode is blank and the plot is not P0.
            var plotData = PlotDataModeInfo.CreatePlotDataInfo(PlotDataModeOptions.ChartDefault, IndexInfo.CreateDefaultIndexInfo(), RelativeInfo.UseIndex(string.Empty));

            if (!string.IsNullOrWhiteSpace(pMode))
            {
                var valId = string.Empty;
                var valIndex = IndexInfo.DefaultIndexValue();
                var indexValueType = IndexValueType.Value;
                var indexDate = new ContextRelativeDate(ContextRelativeDateEnum.FirstTradingRecord);
                string relativeIdentifier = string.Empty;
                var indexParsed = false;

                // VAL_ID takes precedence over VAL. "primary" in any letter case selects
                // PrimaryIdentifier, and any other text selects a custom identifier. When VAL_ID
                // is absent, TryGetValue leaves valId null rather than empty, and that null is
                // what reaches CreateIndexInfo.
                if (plotOptions.TryGetValue(ValueIdKey, out valId))
                {
                    if (valId.Equals(PrimaryIdKey, StringComparison.OrdinalIgnoreCase))
                    {
                        indexValueType = IndexValueType.PrimaryIdentifier;
                    }
                    else
                    {
                        indexValueType = IndexValueType.CustomIdentifier;
                    }
                }
                else if (plotOptions.TryGetValue(ValueKey, out string valIndexString))
                {
                    // The value is parsed with the invariant culture and thousands separators
                    // allowed, so "1,000.5" gives 1000.5.
                    indexParsed = double.TryParse(valIndexString, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out valIndex);
                    indexValueType = IndexValueType.Value;
                }

                // This covers both a VAL that fails to parse and the VAL_ID path, which never
                // parses a number; in either case the default index value is used.
                if (!indexParsed)
                {
                    valIndex = IndexInfo.DefaultIndexValue();
                }

                if (plotOptions.TryGetValue(DateKey, out string indexDateString))
                {
                    // Without DATE, the index stays anchored at the first trading record.
                    indexDate = new ContextRelativeDate(indexDateString);
                }

                // Reads the identifier that TryExtractPlotDataModeInfo stored under the prefixed
                // key. When it is missing, the identifier becomes empty rather than null.
                if (!plotOptions.TryGetValue(string.Format(_plotArgument, RelativeIdentifierKey), out relativeIdentifier))
                {
                    relativeIdentifier = string.Empty;
                }

                IndexInfo indexInfo = IndexInfo.CreateIndexInfo(indexValueType, valIndex, indexDate, valId);
                RelativeInfo relativeInfo = RelativeInfo.UseIndex(relativeIdentifier);

                // Upper-casing makes matching case-insensitive: "rel_d" becomes "REL_D" and
                // selects Relative with division by the benchmark.
                pMode = pMode.ToUpper(CultureInfo.InvariantCulture);
                switch (pMode)
                {
                    // IND and IND_A produce the same result here.
                    case "IND":
                        plotData = PlotDataModeInfo.CreatePlotDataInfo(PlotDataModeOptions.ChartDefault, indexInfo, relativeInfo);
                        break;
                    case "IND_A":
                        plotData = PlotDataModeInfo.CreatePlotDataInfo(PlotDataModeOptions.ChartDefault, indexInfo, relativeInfo);
                        break;
                    case "REL":
                        plotData = PlotDataModeInfo.CreatePlotDataInfo(PlotDataModeOptions.Relative, indexInfo, relativeInfo);
                        break;
                    case "REL_S":
                        plotData = PlotDataModeInfo.CreatePlotDataInfo(PlotDataModeOptions.Relative, indexInfo, RelativeInfo.SubtractBenchmark(relativeIdentifier));
                        break;
                    case "REL_D":
                        plotData = PlotDataModeInfo.CreatePlotDataInfo(PlotDataModeOptions.Relative, indexInfo, RelativeInfo.DivideByBenchmark(relativeIdentifier));
                        break;
                    case "LINK":
                        // The comparison is exact and case-sensitive against the trimmed prefix,
                        // so only a plot whose prefix reduces to "P0" is rejected.
                        if (_plotPrefix.Equals("P0"))
                        {
                            throw new SyvarelException("P0 cannot link to itself.");
                        }

                        plotData = PlotDataModeInfo.CreatePlotDataInfo(PlotDataModeOptions.ChartDefault, indexInfo, relativeInfo);
                        break;
                    case "ABS":
                        plotData = PlotDataModeInfo.CreatePlotDataInfo(PlotDataModeOptions.Absolute, indexInfo, relativeInfo);
                        break;
                    default:
                        // Any other non-blank mode throws, naming the plot and the upper-cased
                        // mode.
                        throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, "'{0}': Plot Mode '{1}' can not be found.", _plotPrefix, pMode));
                }
            }
            else if (_plotPrefix.Equals("P0"))
            {
                // With no mode, the P0 plot defaults to Absolute while every other plot keeps
                // ChartDefault.
                plotData = PlotDataModeInfo.CreatePlotDataInfo(PlotDataModeOptions.Absolute, IndexInfo.CreateDefaultIndexInfo(), RelativeInfo.UseIndex(string.Empty));
            }

            return plotData;
        }
    }
}
