/*
 * Holds a fixed set of switches and lists that describe what a chart type lets the user do. It is
 * serialized with Json.NET through the opt-in JsonProperty fields, not through the read-only
 * properties that expose them. The public constructor is the only place fields get their final
 * values: the JSON constructor chains into it with empty collections, and With chains into it with
 * the current value for every argument left null. All three routes therefore copy the identifier
 * lists into arrays and the label types into a new HashSet. The extension class at the end maps
 * the supported frequency type to default frequency units or settings.
 */
using Newtonsoft.Json;

using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.Platform.Application.ICS.General.Drawings;

using log4net;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public class ChartBehavior : ChartTypeBehaviorBase
    {
        [JsonProperty("CanChangeCalendar")]
        readonly bool _canChangeCalendar;

        [JsonProperty("CanChangeEndOfLineLabels")]
        readonly bool _canChangeEndOfLineLabels;

        [JsonProperty("CanAddSeries")]
        readonly bool _canAddSeries;

        [JsonProperty("CanAddPlots")]
        readonly bool _canAddPlots;

        [JsonProperty("CanChangeCurrency")]
        readonly bool _canChangeCurrency;

        [JsonProperty("CanToggleGraphAllMode")]
        readonly bool _canToggleGraphAllMode;

        [JsonProperty("CanChangeComparisonTickers")]
        readonly bool _canChangeComparisonTickers;

        [JsonProperty("CanAddValuationLines")]
        readonly bool _canAddValuationLines;

        [JsonProperty("CanResampleEconSeries")]
        readonly bool _canResampleEconSeries;

        [JsonProperty("TopPanelPlugin")]
        readonly TopPanelPlugins _topPanelPlugin;

        /// <summary>
        /// Stored as an array copied from the constructor argument, so later changes to the
        /// caller's sequence do not show here.
        /// </summary>
        [JsonProperty("PrimaryIdentifierTypes")]
        readonly IEnumerable<string> _primaryIdentifierTypes;

        [JsonProperty("ExcludedTypeAheadIdentifierTypes")]
        readonly IEnumerable<string> _excludedTypeAheadIdentifierTypes;

        [JsonProperty("IncludedTypeAheadIdentifierTypes")]
        readonly IEnumerable<string> _includedTypeAheadIdentifierTypes;

        /// <summary>
        /// Always a HashSet built by the constructor, so a label type passed twice is kept once.
        /// </summary>
        [JsonProperty("SupportedEndOfLineLabelsTypes")]
        readonly ISet<EndOfLineLabelsType> _supportedEndOfLineLabelsTypes;

        [JsonProperty("SupportedFrequencyType")]
        readonly FrequencyType _supportedFrequencyType;

        [JsonProperty("SupportsFdsStats")]
        readonly bool _supportsFdsStats;

        [JsonProperty("DisableExcelConnect")]
        readonly bool _disableExcelConnect;

        [JsonProperty("SupportsDrawingTools")]
        readonly bool _supportsDrawingTools;

        /// <summary>
        /// Built from the tool list passed in; With reads DrawingToolTypes back out of it to
        /// rebuild the subset when no new list is given.
        /// </summary>
        [JsonProperty("SupportedDrawingTools")]
        readonly DrawingToolsSubset _supportedDrawingTools;

        [JsonProperty("CanToggleShowSeriesValues")]
        readonly bool _canToggleShowSeriesValues;

        [JsonProperty("SupportsMultiDimensionalComps")]
        readonly bool _supportsMultiDimensionalComps;

        [JsonProperty("CanCopyAsCSV")]
        readonly bool _canCopyAsCSV;

        /// <summary>
        /// The JSON constructor starts this as an empty string, and the public constructor requires
        /// a non-null value.
        /// </summary>
        [JsonProperty("EmptyPlotMessage")]
        readonly string _emptyPlotMessage;

        /// <summary>
        /// The JSON key is "SizePlotType" while the field and property use SizePlots; renaming the
        /// attribute would stop existing JSON from filling this field.
        /// </summary>
        [JsonProperty("SizePlotType")]
        readonly SizePlotType _sizePlotsType;

        [JsonProperty("CanChangeChartFrequency")]
        readonly bool _canChangeChartFrequency;

        public bool CanChangeCalendar => _canChangeCalendar;

        public bool CanChangeEndOfLineLabels => _canChangeEndOfLineLabels;

        public bool CanAddSeries => _canAddSeries;

        public bool CanAddPlots => _canAddPlots;

        public bool CanChangeCurrency => _canChangeCurrency;

        public bool CanToggleGraphAllMode => _canToggleGraphAllMode;

        public bool CanChangeComparisonTickers => _canChangeComparisonTickers;

        public bool CanAddValuationLines => _canAddValuationLines;

        public bool CanResampleEconSeries => _canResampleEconSeries;

        public TopPanelPlugins TopPanelPlugin => _topPanelPlugin;

        public IEnumerable<string> PrimaryIdentifierTypes => _primaryIdentifierTypes;

        public IEnumerable<string> ExcludedTypeAheadIdentifierTypes => _excludedTypeAheadIdentifierTypes;

        public IEnumerable<string> IncludedTypeAheadIdentifierTypes => _includedTypeAheadIdentifierTypes;

        public ISet<EndOfLineLabelsType> SupportedEndOfLineLabelsTypes => _supportedEndOfLineLabelsTypes;

        public FrequencyType SupportedFrequencyType => _supportedFrequencyType;

        public bool SupportsFdsStats => _supportsFdsStats;

        public bool DisableExcelConnect => _disableExcelConnect;

        public bool SupportsDrawingTools => _supportsDrawingTools;

        public DrawingToolsSubset SupportedDrawingTools => _supportedDrawingTools;

        public bool CanToggleShowSeriesValues => _canToggleShowSeriesValues;

        public bool SupportsMultiDimensionalComps => _supportsMultiDimensionalComps;

        public bool CanCopyAsCSV => _canCopyAsCSV;

        public string EmptyPlotMessage => _emptyPlotMessage;

        public SizePlotType SizePlotsType => _sizePlotsType;

        public bool CanChangeChartFrequency => _canChangeChartFrequency;

        /// <summary>
        /// Json.NET calls this before filling fields from JSON, so any field absent from the
        /// document keeps the value the chained constructor gives it. For example, JSON without
        /// "CanAddValuationLines" ends up false, JSON without "CanAddPlots" ends up true, and
        /// missing lists become empty rather than null.
        /// </summary>
        [JsonConstructor]
        private ChartBehavior()
        : this(Enumerable.Empty<string>(), Enumerable.Empty<string>(), Enumerable.Empty<string>(), Enumerable.Empty<EndOfLineLabelsType>(),
            Enumerable.Empty<DrawingTools>(), string.Empty)
        {
        }

        [SuppressMessage("ReSharper", "OptionalParameterHierarchyMismatch")]
        public ChartBehavior(
            IEnumerable<string> primaryIdentifierTypes,
            IEnumerable<string> includedTypeAheadIdentifierTypes,
            IEnumerable<string> excludedTypeAheadIdentifierTypes,
            IEnumerable<EndOfLineLabelsType> supportedEndOfLineLabelsTypes,
            IEnumerable<DrawingTools> supportedDrawingToolTypes,
            string emptyPlotMessage,
            bool canAddPlots = true,
            bool canChangeCurrency = true,
            bool canAddSeries = true,
            bool canToggleGraphAllMode = true,
            bool canChangeEndOfLineLabels = true,
            bool canChangeComparisonTickers = true,
            bool disableExcelConnect = false,
            bool supportsDrawingTools = true,
            bool canAddValuationLines = false,
            bool canToggleShowSeriesValues = false,
            TopPanelPlugins topPanelPlugin = TopPanelPlugins.PriceChangeMonitor,
            FrequencyType supportedFrequencyType = FrequencyType.Historical,
            bool canCopyAsCSV = true,
            bool supportsFdsStats = true,
            bool supportsMultiDimensionalComps = true,
            SizePlotType sizePlotType = SizePlotType.Default,
            bool canChangeCalendar = true,
            bool canResampleEconSeries = false,
            bool canChangeChartFrequency = true)
        {
            // None of the collections or the message may be null: ToArray and the HashSet
            // constructor below throw ArgumentNullException on a null sequence.
            Contract.Requires(null != primaryIdentifierTypes);
            Contract.Requires(null != includedTypeAheadIdentifierTypes);
            Contract.Requires(null != excludedTypeAheadIdentifierTypes);
            Contract.Requires(null != supportedEndOfLineLabelsTypes);
            Contract.Requires(null != emptyPlotMessage);
            Contract.Requires(null != supportedDrawingToolTypes);

            //Set these read-only fields first to prevent ReSharper 'use of unassigned readonly field' warnings.
            _supportedEndOfLineLabelsTypes = new HashSet<EndOfLineLabelsType>();
            _supportedFrequencyType = FrequencyType.Historical;
            _supportsFdsStats = true;
            _supportsDrawingTools = true;
            _supportedDrawingTools = DrawingToolsSubset.Empty;
            _supportsMultiDimensionalComps = true;
            _canChangeEndOfLineLabels = canChangeEndOfLineLabels;
            _canAddPlots = canAddPlots;
            _canAddSeries = canAddSeries;
            _canChangeCurrency = canChangeCurrency;
            _canToggleGraphAllMode = canToggleGraphAllMode;
            _canChangeComparisonTickers = canChangeComparisonTickers;
            _canAddValuationLines = canAddValuationLines;
            _topPanelPlugin = topPanelPlugin;
            // ToArray copies the sequence once, so a lazy query passed in is evaluated here and
            // not on each read of the property.
            _primaryIdentifierTypes = primaryIdentifierTypes.ToArray();
            _disableExcelConnect = disableExcelConnect;
            _supportsDrawingTools = supportsDrawingTools;
            _canToggleShowSeriesValues = canToggleShowSeriesValues;
            // Replaces the placeholder set above with a copy of the argument; duplicates collapse.
            // Because With passes the current set back in, each derived instance gets its own set.
            _supportedEndOfLineLabelsTypes = new HashSet<EndOfLineLabelsType>(supportedEndOfLineLabelsTypes);
            _canCopyAsCSV = canCopyAsCSV;
            _excludedTypeAheadIdentifierTypes = excludedTypeAheadIdentifierTypes.ToArray();
            _includedTypeAheadIdentifierTypes = includedTypeAheadIdentifierTypes.ToArray();
            _supportsFdsStats = supportsFdsStats;
            _emptyPlotMessage = emptyPlotMessage;
            _supportedFrequencyType = supportedFrequencyType;
            _supportsMultiDimensionalComps = supportsMultiDimensionalComps;
            _supportedDrawingTools = new DrawingToolsSubset(supportedDrawingToolTypes);
            _sizePlotsType = sizePlotType;
            _canChangeCalendar = canChangeCalendar;
            _canResampleEconSeries = canResampleEconSeries;
            _canChangeChartFrequency = canChangeChartFrequency;
        }

        /// <summary>
        /// Returns a new instance and leaves this one unchanged. Every argument left null keeps
        /// this instance's value through ??, so a value can be changed but never cleared to null.
        /// Example: behavior.With(canAddPlots: false) copies every other field and changes only
        /// CanAddPlots.
        /// </summary>
        public ChartBehavior With(
            bool? canChangeEndOfLineLabels = null,
            bool? canAddPlots = null,
            bool? canAddSeries = null,
            bool? canChangeCurrency = null,
            bool? canToggleGraphAllMode = null,
            bool? canChangeComparisonTickers = null,
            bool? canAddValuationLines = null,
            TopPanelPlugins? topPanelPlugin = null,
            IEnumerable<string> primaryIdentifierTypes = null,
            IEnumerable<string> excludedTypeAheadIdentifierTypes = null,
            IEnumerable<string> includedTypeAheadIdentifierTypes = null,
            ISet<EndOfLineLabelsType> supportedEndOfLineLabelsTypes = null,
            IEnumerable<DrawingTools> supportedDrawingToolTypes = null,
            FrequencyType? supportedFrequencyType = null,
            bool? supportsFdsStats = null,
            bool? disableExcelConnect = null,
            bool? supportsDrawingTools = null,
            bool? canToggleShowSeriesValues = null,
            bool? supportsMultiDimensionalComps = null,
            bool? canCopyAsCSV = null,
            string emptyPlotMessage = null,
            SizePlotType? sizePlotType = null,
            bool? canChangeCalendar = null,
            bool? canResampleEconSeries = null,
            bool? canChangeChartFrequency = null)
        {
            return new ChartBehavior(
                primaryIdentifierTypes ?? _primaryIdentifierTypes,
                includedTypeAheadIdentifierTypes ?? _includedTypeAheadIdentifierTypes,
                excludedTypeAheadIdentifierTypes ?? _excludedTypeAheadIdentifierTypes,
                supportedEndOfLineLabelsTypes ?? _supportedEndOfLineLabelsTypes,
                supportedDrawingToolTypes ?? _supportedDrawingTools.DrawingToolTypes,
                emptyPlotMessage ?? _emptyPlotMessage,
                canAddPlots ?? _canAddPlots,
                canChangeCurrency ?? _canChangeCurrency,
                canAddSeries ?? _canAddSeries,
                canToggleGraphAllMode ?? _canToggleGraphAllMode,
                canChangeEndOfLineLabels ?? _canChangeEndOfLineLabels,
                canChangeComparisonTickers ?? _canChangeComparisonTickers,
                disableExcelConnect ?? _disableExcelConnect,
                supportsDrawingTools ?? _supportsDrawingTools,
                canAddValuationLines ?? _canAddValuationLines,
                canToggleShowSeriesValues ?? _canToggleShowSeriesValues,
                topPanelPlugin ?? _topPanelPlugin,
                supportedFrequencyType ?? _supportedFrequencyType,
                canCopyAsCSV ?? _canCopyAsCSV,
                supportsFdsStats ?? _supportsFdsStats,
                supportsMultiDimensionalComps ?? _supportsMultiDimensionalComps,
                sizePlotType ?? _sizePlotsType,
                canChangeCalendar ?? _canChangeCalendar,
                canResampleEconSeries ?? _canResampleEconSeries,
                canChangeChartFrequency ?? _canChangeChartFrequency);
        }
    }

    public static class ChartTypeBehaviorUtils
    {
        public static IEnumerable<FrequencyUnit> GetDefaultFrequencyUnits(this ChartBehavior behaivor)
        {
            // Historical returns the historical list as is. Intraday returns the intraday units
            // followed by the historical ones, with Union dropping any unit already seen by
            // default equality; for example, intraday {A, B} and historical {B, C} yield A, B, C.
            // Union is deferred, so it runs again each time the result is enumerated. Any other
            // FrequencyType value throws.
            switch (behaivor.SupportedFrequencyType)
            {
                case FrequencyType.Historical:
                    {
                        return FrequencyUnit.DefaultHistoricalFrequencies;
                    }

                case FrequencyType.Intraday:
                    {
                        return FrequencyUnit.DefaultIntradayFrequencies.Union(FrequencyUnit.DefaultHistoricalFrequencies);
                    }

                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        public static IEnumerable<FrequencySetting> GetDefaultFrequencySettings(this ChartBehavior behaivor)
        {
            // Same mapping as GetDefaultFrequencyUnits, applied to frequency settings. Both
            // switches need a case for any new FrequencyType member, or that value reaches the
            // default branch and throws.
            switch (behaivor.SupportedFrequencyType)
            {
                case FrequencyType.Historical:
                    {
                        return FrequencySetting.DefaultHistoricalFrequencySettings;
                    }

                case FrequencyType.Intraday:
                    {
                        return FrequencySetting.DefaultIntradayFrequencySettings.Union(FrequencySetting.DefaultHistoricalFrequencySettings);
                    }

                default:
                    throw new ArgumentOutOfRangeException();
            }
        }
    }
}
