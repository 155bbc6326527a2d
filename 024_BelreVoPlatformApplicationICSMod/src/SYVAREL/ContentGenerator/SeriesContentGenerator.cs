namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.General.Drawings;
    using BelreVo.Platform.Application.ICS.Model.Drawings;
    using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
    using BelreVo.Platform.Application.ICS.Utilities;
    using BelreVo.Platform.ApplicationInterface;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Globalization;
    using System.Linq;

    /// <summary>
    /// Provides method to generate the SeriesContent for the given seriesPrefix.
    /// </summary>
    internal class SeriesContentGenerator
    {
        /// <summary>
        /// The series prefix
        /// </summary>
        private readonly string _seriesPrefix;

        /// <summary>
        /// The series argument
        /// </summary>
        private readonly string _seriesArgument;

        /// <summary>
        /// The formual key
        /// </summary>
        public const string FormualKey = "FORMULA";

        /// <summary>
        /// The type identifier key
        /// </summary>
        public const string TypeIdKey = "TYPE";

        /// <summary>
        /// The index key
        /// </summary>
        private const string IndexKey = "INDEX";

        /// <summary>
        /// The relative key
        /// </summary>
        private const string RelativeKey = "RELATIVE";

        /// <summary>
        /// The needs ticker key
        /// </summary>
        private const string NeedsTickerKey = "NEEDSTICKER";

        /// <summary>
        /// The compare key
        /// </summary>
        private const string CompareKey = "COMPARE";

        /// <summary>
        /// The hide key
        /// </summary>
        private const string HideKey = "HIDE";

        /// <summary>
        /// The supports fiscal key
        /// </summary>
        private const string SupportsFiscalKey = "FISCAL";

        /// <summary>
        /// The color key
        /// </summary>
        private const string ColorKey = "COLOR";

        /// <summary>
        /// The color attribute key
        /// </summary>
        private const string ColorAttrKey = "COLOR_ATTR";

        /// <summary>
        /// The color threshold key
        /// </summary>
        private const string ColorThresholdKey = "COLOR_THRESHOLD";

        /// <summary>
        /// The annotation key
        /// </summary>
        private const string AnnotationKey = "ANNOT";

        /// <summary>
        /// The attributes key
        /// </summary>
        private const string AttributesKey = "ATTRIBUTES";

        /// <summary>
        /// The x attribute key
        /// </summary>
        private const string XAttrKey = "X_ATTR";

        /// <summary>
        /// The y attribute key
        /// </summary>
        private const string YAttrKey = "Y_ATTR";

        /// <summary>
        /// The name key
        /// </summary>
        private const string NameKey = "NAME";

        /// <summary>
        /// The frequency key
        /// </summary>
        private const string FreqKey = "FRQ";

        /// <summary>
        /// The drawing tools key
        /// </summary>
        private const string DrawingToolsKey = "DTOOLS";

        /// <summary>
        /// The axis key
        /// </summary>
        private const string AxisKey = "AXIS";

        /// <summary>
        /// The draw style key
        /// </summary>
        private const string DrawStyleKey = "DRAWSTYLE";

        /// <summary>
        /// The state
        /// </summary>
        private readonly IApplicationState _state;

        /// <summary>
        /// Initializes a new instance of the <see cref="SeriesContentGenerator" /> class.
        /// </summary>
        /// <param name="state">The state.</param>
        /// <param name="seriesPrefix">The series prefix.</param>
        private SeriesContentGenerator(IApplicationState state, string seriesPrefix)
        {
            Contract.Requires(state != null);
            Contract.Requires(!string.IsNullOrEmpty(seriesPrefix));

            _state = state;
            // Trailing underscores are trimmed so the bare prefix can build data-content keys
            // ("<series>D<n>_") and appear in error messages.
            _seriesPrefix = seriesPrefix.TrimEnd('_');
            // The untrimmed prefix keeps its separator, so "P1S0_" with key "NAME" reads
            // "P1S0_NAME".
            _seriesArgument = seriesPrefix + "{0}";
        }

        /// <summary>
        /// Extracts the series content.
        /// </summary>
        /// <param name="state">The state.</param>
        /// <param name="seriesPrefix">The series prefix.</param>
        /// <returns>
        /// The Series Content.
        /// </returns>
        public static SeriesContent ExtractSeriesContent(IApplicationState state, string seriesPrefix)
        {
            SeriesContent series;

            var generator = new SeriesContentGenerator(state, seriesPrefix);
            string type;
            // A non-blank TYPE takes precedence over FORMULA; a typed series is built from the
            // type alone and skips name, data, colour and axis-attribute parsing, though optional
            // content is still added below.
            if (generator.TryExtractTypeId(out type))
            {
                series = new SeriesContent(type);
            }
            else if (generator.TryExtractFormula(out type))
            {
                var dataList = generator.ExtractDataContentList();

                DataContent colorData;
                if (!generator.TryExtractColorData(out colorData))
                {
                    colorData = null;
                }

                Dictionary<string, string> xAttrs;
                if (!generator.TryExtractAttributes(XAttrKey, out xAttrs))
                {
                    xAttrs = null;
                }

                Dictionary<string, string> yAttrs;
                if (!generator.TryExtractAttributes(YAttrKey, out yAttrs))
                {
                    yAttrs = null;
                }

                string name;
                // A missing or whitespace-only NAME falls back to "ICS Series".
                if (!generator.TryExtraName(out name) || string.IsNullOrWhiteSpace(name))
                {
                    name = "ICS Series";
                }

                var needsTicker = generator.ExtractNeedsTicker();

                series = new SeriesContent(type, name, dataList, colorData, xAttrs, yAttrs, needsTicker);
            }
            else
            {
                // Neither key is non-blank here (for example, a blank FORMULA that still ended the
                // plot's scan), so an empty series is produced and only optional content is
                // applied.
                series = new SeriesContent();
            }

            generator.AddOptionalContent(series);

            return series;
        }

        /// <summary>
        /// Attempts to extract the Series' TypeId from the state.
        /// </summary>
        /// <param name="type">The type.</param>
        /// <returns>
        ///   <c>true</c> if succeed; otherwise, <c>false</c>.
        /// </returns>
        private bool TryExtractTypeId(out string type)
        {
            var typeArg = string.Format(_seriesArgument, TypeIdKey);

            if (_state.Read(typeArg, out type) && !string.IsNullOrWhiteSpace(type))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Attempts to extract the Series' Formula from the state.
        /// </summary>
        /// <param name="formula">The formula.</param>
        /// <returns>
        ///   <c>true</c> if succeed; otherwise, <c>false</c>.
        /// </returns>
        private bool TryExtractFormula(out string formula)
        {
            var typeArg = string.Format(_seriesArgument, FormualKey);

            if (_state.Read(typeArg, out formula) && !string.IsNullOrWhiteSpace(formula))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Attempts to extract the name from the state.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <returns>
        ///   <c>true</c> if succeed; otherwise, <c>false</c>.
        /// </returns>
        private bool TryExtraName(out string name)
        {
            var nameArg = string.Format(_seriesArgument, NameKey);

            return _state.Read(nameArg, out name);
        }

        /// <summary>
        /// Attempts to extract the color data from the state.
        /// </summary>
        /// <param name="color">The color.</param>
        /// <returns>
        ///   <c>true</c> if succeed; otherwise, <c>false</c>.
        /// </returns>
        private bool TryExtractColorData(out DataContent color)
        {
            color = null;

            var colorArg = string.Format(_seriesArgument, ColorKey);

            string value;
            if (_state.Read(colorArg, out value))
            {
                // A blank COLOR counts as absent, and its COLOR_ATTR is then ignored as well.
                if (string.IsNullOrWhiteSpace(value))
                {
                    return false;
                }

                color = new DataContent("Color", value);
                var colorAttrArg = string.Format(_seriesArgument, ColorAttrKey);

                if (_state.Read(colorAttrArg, out value))
                {
                    // COLOR_ATTR is read only when a colour is present; on its own it has no
                    // effect.
                    var attrs = ContentGeneratorHelpers.ParseKeyValuePairs(value, string.Format("Attributes of {0} are incorrectly formatted", ColorAttrKey));
                    color.Attributes = attrs;
                }

                return true;
            }

            return false;
        }

        /// <summary>
        /// Extracts if series requires a ticker.
        /// </summary>
        /// <returns>
        /// True if requires ticker; otherwise; False.
        /// </returns>
        private bool ExtractNeedsTicker()
        {
            bool needsTicker;

            if (ContentGeneratorHelpers.TryExtractBooleanProperty(_state, string.Format(_seriesArgument, NeedsTickerKey), out needsTicker))
            {
                return needsTicker;
            }

            // A missing or unparsable NEEDSTICKER defaults to requiring a ticker.
            return true;
        }

        /// <summary>
        /// Extracts the data content list.
        /// </summary>
        /// <returns>List of Data Content</returns>
        private IEnumerable<DataContent> ExtractDataContentList()
        {
            var argumentStart = _seriesPrefix + "D{0}_";
            IList<DataContent> dataList = new List<DataContent>();

            string arg;
            var count = 0;
            var formatArgument = string.Format(argumentStart, count);

            // Data entries are numbered from zero without gaps; the first index without a NAME key
            // ends the list, so later entries are never read.
            while (_state.Read(formatArgument + NameKey, out arg))
            {
                var data = DataContentGenerator.ExtractDataContent(_state, formatArgument);
                dataList.Add(data);

                count++;
                formatArgument = string.Format(argumentStart, count);
            }

            return dataList;
        }

        /// <summary>
        /// Extracts the attribute with given key from state.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="attrs">The attributes.</param>
        /// <returns>
        /// True if parses; otherwise; False
        /// </returns>
        private bool TryExtractAttributes(string key, out Dictionary<string, string> attrs)
        {
            var arg = string.Format(_seriesArgument, key);

            attrs = null;
            string attr;
            if (_state.Read(arg, out attr))
            {
                attrs = ContentGeneratorHelpers.ParseKeyValuePairs(attr, string.Format("Attributes of {0} are incorrectly formatted.", arg));
                return true;
            }

            return false;
        }

        /// <summary>
        /// Adds the optional content.
        /// </summary>
        /// <param name="series">The series.</param>
        private void AddOptionalContent(SeriesContent series)
        {
            // Each property is assigned only when its key is found, so values the series already
            // has stay unless overridden.
            AddProperties(series);

            Dictionary<string, string> attributes;
            if (TryExtractAttributes(AttributesKey, out attributes))
            {
                series.Attributes = attributes;
            }

            FrequencySetting freq;
            if (TryExtractFrequency(out freq))
            {
                series.Frequency = freq;
            }

            AxisType type;
            if (TryExtractAxisType(out type))
            {
                series.AxisType = type;
            }

            IList<string> annotation;
            if (TryExtractAnnoations(out annotation))
            {
                series.Annotations = annotation;
            }

            IList<DrawingToolContent> drawingTools;
            if (TryExtractDrawingTools(out drawingTools))
            {
                series.DrawingTools = drawingTools;
            }

            string colorThreshould;
            if (_state.Read(string.Format(_seriesArgument, ColorThresholdKey), out colorThreshould))
            {
                series.ColorThreshould = colorThreshould;
            }

            IcsDrawStyle drawStyle;
            if (TryExtractDrawStyle(out drawStyle))
            {
                series.DrawStyle = drawStyle;
            }
        }

        /// <summary>
        /// Adds the additional properties to the series.
        /// </summary>
        /// <param name="series">The series.</param>
        private void AddProperties(SeriesContent series)
        {
            bool value;
            if (ContentGeneratorHelpers.TryExtractBooleanProperty(_state, string.Format(_seriesArgument, IndexKey), out value))
            {
                series.Index = value;
            }

            if (ContentGeneratorHelpers.TryExtractBooleanProperty(_state, string.Format(_seriesArgument, RelativeKey), out value))
            {
                series.Relative = value;
            }

            if (ContentGeneratorHelpers.TryExtractBooleanProperty(_state, string.Format(_seriesArgument, CompareKey), out value))
            {
                series.Compare = value;
            }

            if (ContentGeneratorHelpers.TryExtractBooleanProperty(_state, string.Format(_seriesArgument, HideKey), out value))
            {
                series.Hide = value;
            }

            if (ContentGeneratorHelpers.TryExtractBooleanProperty(_state, string.Format(_seriesArgument, SupportsFiscalKey), out value))
            {
                series.SupportsFiscalFrequency = value;
            }
        }

        /// <summary>
        /// Attempts to extract the frequency.
        /// </summary>
        /// <param name="frequency">The frequency.</param>
        /// <returns>
        /// True if parsed; otherwise, False.
        /// </returns>
        private bool TryExtractFrequency(out FrequencySetting frequency)
        {
            frequency = null;
            var freqArg = string.Format(_seriesArgument, FreqKey);
            string freqText;
            if (_state.Read(freqArg, out freqText))
            {
                // Any frequency text is accepted here; validation, if any, is left to
                // FrequencySetting.
                frequency = FrequencySetting.GetOrCreate(freqText);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Attempts to extract the type of the axis.
        /// </summary>
        /// <param name="type">The type.</param>
        /// <returns>
        /// True if parsed; otherwise, False.
        /// </returns>
        /// <exception cref="System.ArgumentException">
        /// {0}: Axis type {1} cannot be found.
        /// </exception>
        private bool TryExtractAxisType(out AxisType type)
        {
            type = default(AxisType);
            var axisArg = string.Format(_seriesArgument, AxisKey);
            string axisText;
            if (_state.Read(axisArg, out axisText))
            {
                Enum seriesAxisType;
                // Axis text is matched against type aliases case-insensitively; an unknown alias
                // fails extraction instead of being ignored.
                if (!General.EnumExtensionMethods.TryGetEnumFromTypeAlias(typeof(AxisType), axisText.ToUpper(CultureInfo.InvariantCulture), out seriesAxisType))
                {
                    throw new ArgumentException(string.Format("{0}: Axis type '{1}' cannot be found.", _seriesPrefix, axisText));
                }

                type = (AxisType)seriesAxisType;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Attempts to extract the Series Annotations.
        /// </summary>
        /// <param name="annotation">The annotation.</param>
        /// <returns>
        /// True if parsed; otherwise, False.
        /// </returns>
        private bool TryExtractAnnoations(out IList<string> annotation)
        {
            annotation = null;
            var annotArg = string.Format(_seriesArgument, AnnotationKey);
            string annotAttr;
            if (_state.Read(annotArg, out annotAttr))
            {
                annotation = ContentGeneratorHelpers.ParseList(annotAttr);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Attempts to extract the series drawing tools.
        /// </summary>
        /// <param name="drawingtools">The drawingtools.</param>
        /// <returns>
        /// True if parsed; otherwise, False.
        /// </returns>
        private bool TryExtractDrawingTools(out IList<DrawingToolContent> drawingtools)
        {
            // The list is created even when DTOOLS is missing, but the caller assigns it only on a
            // true result.
            drawingtools = new List<DrawingToolContent>();
            var dToolsArg = string.Format(_seriesArgument, DrawingToolsKey);
            string dToolsString;
            if (_state.Read(dToolsArg, out dToolsString))
            {
                var dToolValues = ContentGeneratorHelpers.ParseList(dToolsString);
                foreach (var value in dToolValues)
                {
                    // A blank item in the list breaks the contract on CreateDrawingToolContent; an
                    // unknown or non-series tool throws.
                    drawingtools.Add(CreateDrawingToolContent(value));
                }

                return true;
            }

            return false;
        }

        /// <summary>
        /// Attempts to extract the draw style content of series.
        /// </summary>
        /// <param name="drawStyle">The draw style content.</param>
        /// <returns>True if parsed; otherwise, False.</returns>
        private bool TryExtractDrawStyle(out IcsDrawStyle drawStyle)
        {
            drawStyle = null;
            string drawStyleString;
            var stateKey = string.Format(_seriesArgument, DrawStyleKey);
            if (_state.Read(stateKey, out drawStyleString))
            {
                // legacy charts used a NA<long> and includes the word NA in the syvarel script. For this use the conversion supplied.
                var convertedDrawStyle = NaConvert.Convert<long>(drawStyleString);
                // An NA value means no draw style and is reported as not found, leaving the
                // series' draw style unchanged.
                if (convertedDrawStyle == NA.Val)
                {
                    return false;
                }

                // attempt to convert to an Ics Draw Style
                return IcsDrawStyleInterops.TryConvertFromFdsChartDrawStyleToIcsDrawStyle(convertedDrawStyle, out drawStyle);
            }

            return false;
        }

        /// <summary>
        /// Creates the drawing tool content.
        /// </summary>
        /// <param name="dtools">The drawing tools.</param>
        /// <returns> the drawing tool content </returns>
        private DrawingToolContent CreateDrawingToolContent(string dtools)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(dtools));

            Enum seriesDrawingToolType;
            if (!General.EnumExtensionMethods.TryGetEnumFromTypeAlias(typeof(DrawingTools), dtools.ToUpper(CultureInfo.InvariantCulture), out seriesDrawingToolType))
            {
                throw new SyvarelException(string.Format("'{0}': Drawing Tool, '{1}', could not be found.", _seriesPrefix, dtools));
            }

            var drawingTool = (DrawingTools)seriesDrawingToolType;
            if (!DrawingToolBehaviors.GetBehavior(drawingTool).IsSeriesBased)
            {
                throw new SyvarelException(string.Format("'{0}': Drawing Tool, '{1}', does not support series drawing capabilities.", _seriesPrefix, dtools));
            }

            var dToolContent = new DrawingToolContent(drawingTool);
            // Each tool's attributes live under "<series><TOOL>_ATTRIBUTES" using the upper-cased
            // tool text, so "trend" reads "P1S0_TREND_ATTRIBUTES".
            var dToolAttr = string.Format(_seriesArgument, (dtools.ToUpper(CultureInfo.InvariantCulture) + "_" + AttributesKey));
            string dToolAttrStr = string.Empty;
            if (_state.Read(dToolAttr, out dToolAttrStr))
            {
                var attrs = ContentGeneratorHelpers.ParseKeyValuePairs(dToolAttrStr, string.Format("{0} are incorrectly formatted. ", dToolAttr));
                dToolContent.Attributes = attrs;
            }

            return dToolContent;
        }
    }
}
