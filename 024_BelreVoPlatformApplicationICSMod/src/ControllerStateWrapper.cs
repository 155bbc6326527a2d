using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Exporting;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Exporting;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.Batching;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;
using BelreVo.Platform.Application.ICS.Utilities;
using log4net;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;
using static BelreVo.Platform.Application.ICS.General.Globals;
using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// A wrapper class around an instance of <see cref="State"/>.
    /// </summary>
    [Export(typeof(ControllerStateWrapper))]
    [PartCreationPolicy(CreationPolicy.NonShared)]
    public class ControllerStateWrapper
    {
        /// <summary>
        /// Key names for values. This group of keys are all the ones possible outside of strings taken directy from the series library file
        /// </summary>
        private static class StateKeys
        {
            /// <summary>
            /// State key #3473: if the chart is open, should it be displayed? (Determines whether PCM appears or not)
            /// </summary>
            internal const string DoesUserWantTopPanelOpen = "PcmUserState";

            /// <summary>
            /// State key #3333: is the Crosshair on
            /// </summary>
            internal const string IsCrosshairActive = "ICS$CROSSHAIR_ON_OR_OFF_SETTING"; //cheetah both-studyview

            /// <summary>
            /// State key: last styleset selected for batching as raw string
            /// </summary>
            internal const string BatchStylesetAsRawString = "ICS$DEFAULT_PRINT_STYLESET";

            /// <summary>
            /// State key: last styleset selected for batching as serialized object
            /// </summary>
            internal const string BatchStylesetAsJsonString = "BatchStyleset";

            /// <summary>
            /// State key: last styleset selected for batching, when there was no styleset selected with batching
            /// </summary>
            internal const string ApplicationStylesetAsRawString = "ICS$DEFAULT_STYLESET";

            /// <summary>
            /// State key: last styleset selected for batching, when there was no styleset selected with batching
            /// </summary>
            internal const string ApplicationStylesetAsJsonString = "ApplicationStyleset";

            /// <summary>
            /// State key: styleset saved to workspace
            /// </summary>
            internal const string WorkspaceStylesetAsJsonString = "WorkspaceStyleset";

            /// <summary>
            /// State key: styleset saved to workspace as raw string
            /// </summary>
            internal const string WorkspaceStyleesetAsRawString = "ICS$INITIAL_STYLESET_NAME"; //cheetah both-studyview

            /// <summary>
            /// is the left hand panel open (#3338)
            /// </summary>
            internal const string LefthandPaneOpen = "ICS$CHARTLIST_EXPANDED_BOOL";

            /// <summary>
            /// If the active chart is locked, do we create a new tab when opening a chart in studyview?
            /// </summary>
            internal const string CreateNewTabWhenActiveIsLocked = "CreateNewTabWhenActiveIsLocked";

            /// <summary>
            /// Whether or not to open the user's default chart (set via "set as default" within the chart list) when the app first loads.  This is relevant when not restoring a previous session.
            /// </summary>
            internal const string OpenUserDefaultChartOnStartup = "OpenUserDefaultChartOnStartup";

            /// <summary>
            /// The state key toggling whether or not the chart plot shows on-axis crosshair labels.
            /// </summary>
            internal const string ShowOnAxisCrosshairLabels = "ICS$SHOW_AXIS_CROSSHAIR_LABELS"; //cheetah both-studyview

            internal const string ShowCrosshairTooltip = "ICS$SHOW_CROSSHAIR_TOOLTIP_SETTING";

            /// <summary>
            /// The state key controlling whether Zoom works on the plot or the entire tool.
            /// </summary>
            internal const string ZoomType = "ICS$ZOOM_TYPE";

            /// <summary>
            /// Determines whether the pdf should embed the font.
            /// </summary>
            internal const string EmbedFontForPdfExporting = "EmbedFont";

            internal const string ActiveChartExportSizeInfo = "ActiveChartExportSizeInfo"; //cheetah both-studyview

            internal const string ActiveChartStylesetInfo = "ActiveChartStylesetInfo";       // cheetah both-studyview

            internal const string BatchPreferences = "BatchPreferences"; //cheetah both-studyview

            internal const string PrimaryYAxisPosition = "PrimaryYAxisPosition";

            /// <summary>
            /// State key: the left hand pane to open on start up
            /// </summary>
            internal const string OpenedLeftHandPaneId = "OpenedLeftHandPaneId";

            internal const string DrawingToolDefaultOptions = "DrawingToolDefaultOptions";

            /// <summary>
            /// State key #3148: persisted tab state
            /// </summary>
            internal const string TabStateKey = "TabState";

            /// <summary>
            /// State key #132: PeriodButtonResetsEndDateToLatest
            /// </summary>
            internal const string PeriodButtonResetsEndDateToLatest = "ICS$PERIOD_BUTTON_RESETS_END_DATE_TO_LATEST";
        }

        /// <summary>
        /// Logger used to write messages to the log file
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(ControllerStateWrapper));

        // static readonly fields should be declared before the constructor that uses them or else they will be null

        /// <summary>
        /// The default embed font value for pdf exporting
        /// </summary>
        private readonly bool _defaultEmbedFont;

        /// <summary>
        /// Default value for whether the crosshairs are active
        /// </summary>
        private readonly bool _defaultIsCrosshairActive;

        private static readonly string DefaultOpenedLeftHandPaneId = string.Empty;

        private static readonly IDictionary<string, SplitAdjustmentOptions> SplitAdjustmentMapping;

        private readonly State _controllerState;
        private readonly IDictionary<string, string> _seriesPropKeyDictionary;
        private static IDictionary<string, string> _parsedSeriesPropKeyDictionary;

        // Maps technical parameters from the .ICS_CHART file to the call to the property method on this class. This way, adding a new study technical parameter to ControllerState.cs will automatically add the appropriate key to ApplyFilterResetsToAppState to be reset when a .ICS_FILTER is applied.
        private readonly IDictionary<TechnicalParameters.TechnicalParameters, Func<string>> _technicalParameterFunctions;

        /// <summary>
        /// The batch preferences to revert to in case the user has set them to always use last selected settings but the controller state has none assigned
        /// </summary>
        public readonly BatchPreferences DefaultBatchPreferences;

        static ControllerStateWrapper()
        {
            // Note for conversions, the SplitFile & SplitAdjustedOption enums are boolean-like values; SplitFile.Off and SplitAdjustedOption.AdjustNone
            SplitAdjustmentMapping = new ConcurrentDictionary<string, SplitAdjustmentOptions>();
            // These strings are the series library file's on/off form of split adjustment. "SPLIT"
            // maps to no adjustment and "UNSPLIT" to split adjustment. The setter relies on this
            // mapping to write values back.
            SplitAdjustmentMapping.Add("SPLIT", SplitAdjustmentOptions.Unsplit);
            SplitAdjustmentMapping.Add("UNSPLIT", SplitAdjustmentOptions.SplitAdjusted); //Note for conversions, Unsplit means split adjust
        }

        /// <summary>
        /// Wraps <paramref name="controllerState"/>, adding properties of type-safe access to values stored therein.
        /// </summary>
        /// <param name="controllerState">The controller state for an instance of the chart tool to wrap with this class</param>
        /// <param name="keyDictionary">The state keys (keys of Dictionary&lt;string, string&gt;) of the series library file</param>
        public ControllerStateWrapper(State controllerState, IDictionary<string, string> keyDictionary)
        {
            // Both arguments are required. Every study property indexes the key dictionary, and
            // every property reads the state.
            if (controllerState == null || keyDictionary == null)
            {
                throw new ArgumentNullException();
            }

            _seriesPropKeyDictionary = keyDictionary;

            // Populates _technicalParameterFunctions. When adding a technical study parameter for the .ICS_FILTER to modify, adding the functional mapping TechnicalParameter -> Function that returns the string representation of the current value (ex, { TechnicalParameters.MovingAverage1, () => NaConvert.Convert<string>(MovingAverage1)} ).
            _technicalParameterFunctions = new Dictionary<TechnicalParameters.TechnicalParameters, Func<string>>
            {
                {TechnicalParameters.TechnicalParameters.MovingAverage1, () => NaConvert.Convert<string>(MovingAverage1)},
                {TechnicalParameters.TechnicalParameters.MovingAverage2, () => NaConvert.Convert<string>(MovingAverage2)},
                {TechnicalParameters.TechnicalParameters.MovingAverage3, () => NaConvert.Convert<string>(MovingAverage3)},
                {TechnicalParameters.TechnicalParameters.MoneyFlow, () => NaConvert.Convert<string>(MoneyFlow)},
                {TechnicalParameters.TechnicalParameters.VolumeMovingAverage, () => NaConvert.Convert<string>(VolumeMovingAverage)},
                {TechnicalParameters.TechnicalParameters.PriceROC, () => NaConvert.Convert<string>(PriceROC)},
                {TechnicalParameters.TechnicalParameters.RelativeStrengthIndex, () => NaConvert.Convert<string>(RelativeStrengthIndex)},
                {TechnicalParameters.TechnicalParameters.WilliamsR, () => NaConvert.Convert<string>(WilliamsR)},
                {TechnicalParameters.TechnicalParameters.BollingerWindow, () => NaConvert.Convert<string>(BollingerWindowPeriods)},
                {TechnicalParameters.TechnicalParameters.BollingerStandardDeviation, () => NaConvert.Convert<string>(BollingerStdDevs)},
                {TechnicalParameters.TechnicalParameters.MACDShort, () => NaConvert.Convert<string>(MACDShorter)},
                {TechnicalParameters.TechnicalParameters.MACDLonger, () => NaConvert.Convert<string>(MACDLonger)},
                {TechnicalParameters.TechnicalParameters.MACDSignal, () => NaConvert.Convert<string>(MACDSignal)},
                {TechnicalParameters.TechnicalParameters.StochOscil, () => NaConvert.Convert<string>(StochOcilK)},
                {TechnicalParameters.TechnicalParameters.StochK, () => NaConvert.Convert<string>(StochOcilKSlowing)},
                {TechnicalParameters.TechnicalParameters.StochD, () => NaConvert.Convert<string>(StochOcilD)},
                {TechnicalParameters.TechnicalParameters.ADXSmoothing, () => NaConvert.Convert<string>(ADXSmoothing)},
                {TechnicalParameters.TechnicalParameters.ExpMovingAverage1, () => NaConvert.Convert<string>(ExponentialMovingAverage1)},
                {TechnicalParameters.TechnicalParameters.ExpMovingAverage2, () => NaConvert.Convert<string>(ExponentialMovingAverage2)},
                {TechnicalParameters.TechnicalParameters.ExpMovingAverage3, () => NaConvert.Convert<string>(ExponentialMovingAverage3)},
                {TechnicalParameters.TechnicalParameters.DTE, () => NaConvert.Convert<string>(DTE) }
            };

            // The defaults below are plain values assigned once per instance. They are used
            // wherever the state has no value or one that cannot be parsed.
            _controllerState = controllerState;
            DefaultStyleset = new FilePathInfo { Volume = "Ics_charts:", Directory = String.Empty, Name = "CARBON", Signature = ".XMLSS" };
            DefaultMovingAverage1 = 50;
            DefaultMovingAverage2 = 100;
            DefaultMovingAverage3 = 200;
            DefaultVolumeMovingAverage = 30;
            DefaultExponentialMovingAverage1 = 50;
            DefaultExponentialMovingAverage2 = 100;
            DefaultExponentialMovingAverage3 = 200;
            DefaultADXSmoothing = 14;//Note for conversions:  100% sure that the default for ADX is 14.  Don't remember the others
            DefaultBollingerWindowPeriods = 20;
            DefaultBollingerStdDevs = 2;
            DefaultMACDShorter = 12;
            DefaultMACDLonger = 26;
            DefaultMACDSignal = 9;
            DefaultMoneyFlow = 50;
            DefaultNetShares = 6;
            DefaultPriceROC = 12;
            DefaultRelativeStrengthIndex = 14;
            DefaultStochOcilK = 5; //Note for conversions:  Not 100% sure that the default is 5
            DefaultStochOcilKSlowing = 3;
            DefaultStochOcilD = 3;
            DefaultWilliamsR = 14;
            DefaultDTE = 100;
            DefaultSplitAdjustment = SplitAdjustmentOptions.Unsplit; //note for conversions:  Default should be SPLIT actually, i.e. off
            DefaultDrawstyle = 22;
            DefaultSeriesColors = false;
            DefaultShowGap = true;    // no land area years before series data begins
                                      //Note for conversions: The default value of this needs to maintain whatever the current value is, I think it defaults to on, but not sure
            DefaultSpinoff = true;
            DefaultCrosshairsMarkerStyle = CrosshairsMarkerStyle.TRACKBALL;
            DefaultZoomType = ZoomType.ZoomPlot;
            DefaultCrosshair = true;
            DefaultSnapToSeries = true;
            DefaultShowOnAxisCrosshairLabels = true;
            DefaultShowCrosshairTooltip = true;
            // By default, LHP should be closed
            DefaultOpenLHPByDefault = false;
            DefaultPromptToSave = false;
            DefaultPromptToDeleteChartlist = true;
            DefaultShowGap = true;
            DefaultDataViewSize = 300;
            DefaultDoesUserWantTopPanelOpen = false; // Don't know whether it's actually the opposite (that it is supposed to be visible by default)
            DefaultShowGraphsInTab = true;
            DefaultIsTopToolbarVisible = true;
            DefaultSnapDrawingToolsToSeries = true;

            DefaultDrawingToolDefaultConfigurationOptions = string.Empty;
            DefaultTabState = "{}";

            DefaultPeriodButtonResetsEndDateToLatest = false;

            _defaultEmbedFont = false;

            // The default enabled periods are a snapshot of PeriodInfo flags taken when the
            // instance is constructed.
            _defaultEnabledPeriods = PeriodInfo.LookupByPeriod.Where(kvp => kvp.Value.IsEnabledByDefault).Select(kvp => kvp.Key).ToList();

            // This is used both when nothing is stored and as the base when only a legacy batch
            // styleset key exists.
            DefaultBatchPreferences = new BatchPreferences(
                new BatchOptions { StylesetGuiPathInfo = new FilePathInfo { Volume = "Ics_charts:", Directory = "/", Name = "White", Signature = ".XMLSS" }},
                new ExportOptions(), BatchJobType.Print);
        }

        /// <summary>
        /// A new ControllerState which should not be stored or saved to workspace
        /// </summary>
        [ImportingConstructor]
        public ControllerStateWrapper(State state, IStaticResourceManager manager)
            : this(state, GetKeyDictionary(state, manager))
        {
        }


        /// <summary>
        /// The key is matched against the description of each TechnicalParameters value. An
        /// unmatched key returns false, and value stays empty.
        /// </summary>
        public bool TryResolveTechnicalParameters(string key, out string value)
        {
            // A null or empty key breaks the contract. The method is only meant for real study
            // keys.
            Contract.Requires(!String.IsNullOrEmpty(key));
            value = string.Empty;

            TechnicalParameters.TechnicalParameters parameter;
            if (!EnumExtensionMethods.TryGetEnumFromDescription(typeof(TechnicalParameters.TechnicalParameters), key, out parameter))
            {
                parameter = TechnicalParameters.TechnicalParameters.Unknown;
            }

            if (parameter.Equals(TechnicalParameters.TechnicalParameters.Unknown))
            {
                return false;
            }
            else
            {
                // A parameter that is recognised but missing from _technicalParameterFunctions
                // throws KeyNotFoundException here. New parameters need an entry in the
                // constructor's map.
                value = _technicalParameterFunctions[parameter].Invoke();
                return true;
            }
        }

        /// <summary>
        /// Queries an IStaticResourceManager implementation for the keydictionary defined in the XML from the Series Library File
        /// </summary>
        /// <param name="state">The state being initialized, for telemetry/logging and in case a key dictionary must be built on the fly.  The key dictionary is cached so the state only has to be read once.</param>
        /// <param name="staticResourceManager">Provides the keydictionary, or the XML to be parsed if the keydictionary has not yet been made.</param>
        /// <returns></returns>
        private static IDictionary<string, string> GetKeyDictionary(State state, IStaticResourceManager staticResourceManager)
        {
            // The parsed dictionary is static and shared by every instance, so the first manager's
            // XML and state decide it for the whole process. There is no lock around the first
            // assignment.
            if (_parsedSeriesPropKeyDictionary == null)
            {
                _parsedSeriesPropKeyDictionary = IcsSeriesXmlParserFactory.GetIcsSeriesXmlParser(staticResourceManager.SeriesLibraryXml, state).SettingKeysById;
            }
            return _parsedSeriesPropKeyDictionary;
        }

        public State State { get { return _controllerState; } }

        /// <summary>
        /// The default value of <b>DoesUserWantTopPanelOpen</b>.
        /// </summary>
        public bool DefaultDoesUserWantTopPanelOpen { get; private set; }

        /// <summary>
        /// Is the Pcm panel currently open
        /// </summary>
        public bool DoesUserWantTopPanelOpen
        {
            get
            {
                // This me be an ICS-specific bool.  It also deals with whether the Pcm is open while a tab loads
                bool isTopPanelOpen = DefaultDoesUserWantTopPanelOpen;
                // The local is seeded with the default so that value is returned whenever the key
                // yields nothing. Every simple bool, int and string property here follows the same
                // pattern.
                _controllerState.TryGetBool(StateKeys.DoesUserWantTopPanelOpen, ref isTopPanelOpen);
                return isTopPanelOpen;
            }
            set
            {
                // Settings levels differ between properties. Panel, tab and workspace layout keys
                // use CheetahUser, while most preferences use Localuser. Some setters pass no
                // level at all.
                _controllerState.SetBool(StateKeys.DoesUserWantTopPanelOpen, value, SettingsLevel_t.WS_LEVEL);
            }
        }

        public bool EmbedFontForPdfExporting
        {
            get
            {
                var embedFont = _defaultEmbedFont;
                State.TryGetBool(StateKeys.EmbedFontForPdfExporting, ref embedFont);
                return embedFont;
            }
            set { State.SetBool(StateKeys.EmbedFontForPdfExporting, value, SettingsLevel_t.APP_LEVEL); }
        }

        /// <summary>
        /// The default value of IsTopToolbarVisible
        /// </summary>
        public bool DefaultIsTopToolbarVisible { get; private set; }

        /// <summary>
        /// A bool representing whether or not the top toolbar is showing (The buttons above the chart plot, not the tabs)
        /// </summary>
        public bool IsTopToolbarVisible
        {
            get
            {
                bool isVisible = DefaultIsTopToolbarVisible;
                _controllerState.TryGetBool("ICS$SHOW_TOP_TOOLBAR", ref isVisible); //cheetah user-studyview
                return isVisible;
            }
            set
            {
                _controllerState.SetBool("ICS$SHOW_TOP_TOOLBAR", value, SettingsLevel_t.WS_LEVEL); //cheetah user-studyview
            }
        }

        /// <summary>
        /// The default value of ShowGraphsInTab
        /// </summary>
        public bool DefaultShowGraphsInTab { get; private set; }

        /// <summary>
        /// A bool representing whether or not tabs are visible
        /// </summary>
        public bool ShowGraphsInTab
        {
            get
            {
                bool showGraphInTabs = DefaultShowGraphsInTab;
                _controllerState.TryGetBool("ShowGraphsInTab", ref showGraphInTabs); //cheetah both-iat
                return showGraphInTabs;
            }
            set
            {
                _controllerState.SetBool("ShowGraphsInTab", value, SettingsLevel_t.APP_LEVEL); //cheetah both
            }
        }

        /// <summary>
        /// The default value for the <see cref="DataViewSize"/>
        /// </summary>
        public int DefaultDataViewSize { get; private set; }

        /// <summary>
        /// How large the DataView currently is.
        /// </summary>
        public int DataViewSize
        {
            get
            {
                var dataViewSize = DefaultDataViewSize;
                _controllerState.TryGetInt("DataViewSize", ref dataViewSize);
                return dataViewSize;
            }
            set { _controllerState.SetInt("DataViewSize", value, SettingsLevel_t.WS_LEVEL); }
        }

        /// <summary>
        /// The default value of <see cref="DataViewOpen"/>
        /// </summary>
        public bool DefaultDataViewOpen { get; private set; }

        /// <summary>
        /// Whether the user currently has the DataView open.
        /// </summary>
        public bool DataViewOpen
        {
            get
            {
                var dataViewOpen = DefaultDataViewOpen;
                _controllerState.TryGetBool("DataViewOpen", ref dataViewOpen);
                return dataViewOpen;
            }
            set { _controllerState.SetBool("DataViewOpen", value, SettingsLevel_t.WS_LEVEL); }
        }

        /// <summary>
        /// The default value of Spinoff
        /// </summary>
        public bool DefaultSpinoff { get; private set; }

        /// <summary>
        /// A boolean representing whether or not the data is spinoff-adjusted
        /// </summary>
        public bool Spinoff
        {
            get
            {
                string spinoff = null;
                // Any stored string other than "0" or "NOSPIN" reads as true, so "1", "SPIN" or an
                // empty string all mean adjusted. The default applies only when the key is absent.
                return _controllerState.TryGetString("ICS$SPINOFF_ADJUSTED", ref spinoff) ?
                    !spinoff.Equals("0") && !spinoff.Equals("NOSPIN") :
                    DefaultSpinoff; // Note on conversions: Spinoff actually defaults to ON
            }
            // The setter writes only "1" or "0", never "NOSPIN". Reading accepts both forms.
            set { _controllerState.SetString("ICS$SPINOFF_ADJUSTED", TranslateSpinoffValue(value)); }
        }

        /// <summary>
        /// Provides conversion to the format ICS needs in order to support backwards compatibility
        /// </summary>
        public static string TranslateSpinoffValue(bool b)
        {
            return b ? "1" : "0";
        }

        /// <summary>
        /// Whether or not to leave a gap in the plot before the first loaded piece of data
        /// </summary>
        public bool DefaultShowGap { get; private set; }

        /// <summary>
        /// Whether or not to leave a gap in the plot before the first loaded piece of data
        /// </summary>
        public bool ShowGap
        {
            get
            {
                bool showGap = DefaultShowGap;
                _controllerState.TryGetBool("SHOW_GAP", ref showGap);
                return showGap;
            }
            set { _controllerState.SetBool("SHOW_GAP", value, SettingsLevel_t.APP_LEVEL); }
        }

        /// <summary>
        /// The default value of PeriodButtonResetsEndDateToLatest
        /// </summary>
        public bool DefaultPeriodButtonResetsEndDateToLatest { get; private set; }

        /// <summary>
        /// Whether or not to reset the end date of a chart when clicking a period button (such as '1 year' or 'MAX')
        /// </summary>
        public bool PeriodButtonResetsEndDateToLatest
        {
            get
            {
                bool showGap = DefaultPeriodButtonResetsEndDateToLatest;
                _controllerState.TryGetBool(StateKeys.PeriodButtonResetsEndDateToLatest, ref showGap);
                return showGap;
            }
            set { _controllerState.SetBool(StateKeys.PeriodButtonResetsEndDateToLatest, value, SettingsLevel_t.APP_LEVEL); }
        }

        /// <summary>
        /// The default value of SeriesColors
        /// </summary>
        public bool DefaultSeriesColors { get; private set; }

        /// <summary>
        /// Whether or not to use different colors for plotlines
        /// </summary>
        public bool SeriesColors
        {
            get
            {
                bool seriesColors = DefaultSeriesColors;
                _controllerState.TryGetBool("ICS$SERIES_COLORS_FLAG", ref seriesColors);
                return seriesColors;
            }
            set { _controllerState.SetBool("ICS$SERIES_COLORS_FLAG", value, SettingsLevel_t.APP_LEVEL); }
        }

        /// <summary>
        /// The default value of the DrawStyle property
        /// </summary>
        public int DefaultDrawstyle { get; private set; }

        /// <summary>
        /// What draw style the plots are set to
        /// </summary>
        public int DrawStyle
        {
            get
            {
                int plotType = DefaultDrawstyle;
                _controllerState.TryGetInt("ICS$PRICE_DRAWSTYLE", ref plotType);
                return plotType;
            }
            set { _controllerState.SetInt("ICS$PRICE_DRAWSTYLE", value, SettingsLevel_t.APP_LEVEL); }
        }

        /// <summary>
        /// The default value of the <see cref="SplitAdjustment"/> property
        /// </summary>
        public SplitAdjustmentOptions DefaultSplitAdjustment { get; private set; }

        /// <summary>
        /// Whether or not split adjustment is being applied.  All ICS pieces use the ControllerState.SplitAdjustment enum except the Series Library file, which uses SPLIT and UNSPLIT
        /// </summary>
        public SplitAdjustmentOptions SplitAdjustment
        {
            get
            {
                string split = null;

                if (_controllerState.TryGetString("ICS$SPLIT_ADJUSTED", ref split))
                {
                    SplitAdjustmentOptions output;
                    // Only the exact, case-sensitive strings "SPLIT" and "UNSPLIT" are recognised.
                    // Any other stored text reads as DefaultSplitAdjustment.
                    return SplitAdjustmentMapping.TryGetValue(split, out output) ? output : DefaultSplitAdjustment;
                }

                return DefaultSplitAdjustment;
            }
            set { _controllerState.SetString("ICS$SPLIT_ADJUSTED", TranslateSplitAdjustmentOptionValue(value)); }
        }

        /// <summary>
        /// Provides conversion to the format ICS needs in order to support backwards compatibility
        /// </summary>
        public static string TranslateSplitAdjustmentOptionValue(SplitAdjustmentOptions option)
        {
            // The reverse lookup covers only AdjustNone ("SPLIT") and AdjustSplitsOnly
            // ("UNSPLIT"). Other options have no entry in this mapping.
            return SplitAdjustmentMapping.ReverseLookup(option);
        }

        /// <summary>
        /// The default value of <see cref="WilliamsR"/>
        /// </summary>
        public int DefaultWilliamsR { get; private set; }

        /// <summary>
        /// The Williams %R value currently applied to the chart
        /// </summary>
        public int WilliamsR
        {
            get
            {
                string williamsString = string.Empty;
                int williams;
                // The state key comes from the series library dictionary. If the library lacks
                // "Williams", the indexer throws KeyNotFoundException in both the getter and the
                // setter. The same applies to every study property keyed this way.
                _controllerState.TryGetString(_seriesPropKeyDictionary["Williams"], ref williamsString);
                // Text that cannot be parsed falls back to the default, and so does a missing
                // value (an empty string). For example, "abc" gives 14.
                if (!int.TryParse(williamsString, out williams)) { williams = DefaultWilliamsR; }
                return williams;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Williams"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="StochOcilD"/>
        /// </summary>
        public int DefaultStochOcilD { get; private set; }

        /// <summary>
        /// The Stochastic Oscillator D value currently applied to the chart
        /// </summary>
        public int StochOcilD
        {
            get
            {
                string stochOcilDString = string.Empty;
                int stochOcilD;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Stochastic Oscillator D Periods"], ref stochOcilDString);
                if (!int.TryParse(stochOcilDString, out stochOcilD)) { stochOcilD = DefaultStochOcilD; }
                return stochOcilD;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Stochastic Oscillator D Periods"], value.ToString()); }
        }

        /// <summary>
        /// The Stochastic Oscillator K Slowing value currently applied to the chart
        /// </summary>
        public int DefaultStochOcilKSlowing { get; private set; }

        /// <summary>
        /// The Stochastic Oscillator K Slowing value currently applied to the chart
        /// </summary>
        public int StochOcilKSlowing
        {
            get
            {
                string stochOcilKSlowingString = string.Empty;
                int stochOcilKSlowing;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Stochastic Oscillator K Slowing Periods"], ref stochOcilKSlowingString);
                if (!int.TryParse(stochOcilKSlowingString, out stochOcilKSlowing)) { stochOcilKSlowing = DefaultStochOcilKSlowing; }
                return stochOcilKSlowing;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Stochastic Oscillator K Slowing Periods"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="StochOcilK"/>
        /// </summary>
        public int DefaultStochOcilK { get; private set; }

        /// <summary>
        /// The Stochastic Oscillator K value currently applied to the chart
        /// </summary>
        public int StochOcilK
        {
            get
            {
                string stochOcilKString = string.Empty;
                int stochOcilK;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Stochastic Oscillator K Periods"], ref stochOcilKString);
                if (!int.TryParse(stochOcilKString, out stochOcilK)) { stochOcilK = DefaultStochOcilK; }
                return stochOcilK;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Stochastic Oscillator K Periods"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="RelativeStrengthIndex"/>
        /// </summary>
        public int DefaultRelativeStrengthIndex { get; private set; }

        /// <summary>
        /// The Relative Strength Index value currently applied to the chart
        /// </summary>
        public int RelativeStrengthIndex
        {
            get
            {
                string relativeStrengthIndexString = string.Empty;
                int relativeStrengthIndex;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Relative Strength Index"], ref relativeStrengthIndexString);
                if (!int.TryParse(relativeStrengthIndexString, out relativeStrengthIndex)) { relativeStrengthIndex = DefaultRelativeStrengthIndex; }
                return relativeStrengthIndex;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Relative Strength Index"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="PriceROC"/>
        /// </summary>
        public int DefaultPriceROC { get; private set; }

        /// <summary>
        /// The Price ROC value currently applied to the chart
        /// </summary>
        public int PriceROC
        {
            get
            {
                string priceROCString = string.Empty;
                int priceROC;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Price ROC"], ref priceROCString);
                if (!int.TryParse(priceROCString, out priceROC)) { priceROC = DefaultPriceROC; }
                return priceROC;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Price ROC"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="NetShares"/>
        /// </summary>
        public int DefaultNetShares { get; private set; }

        /// <summary>
        /// The Net Shares value currently applied to the chart
        /// </summary>
        public int NetShares
        {
            get
            {
                string netSharesInsiderMonthsString = string.Empty;
                int netSharesInsiderMonths;
                _controllerState.TryGetString("ICS$NET_SHARES_INSIDER_MONTHS", ref netSharesInsiderMonthsString);
                if (!int.TryParse(netSharesInsiderMonthsString, out netSharesInsiderMonths)) { netSharesInsiderMonths = DefaultNetShares; }
                return netSharesInsiderMonths;
            }
            set { _controllerState.SetString("ICS$NET_SHARES_INSIDER_MONTHS", value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="MoneyFlow"/>
        /// </summary>
        public int DefaultMoneyFlow { get; private set; }

        /// <summary>
        /// The Money Flow value currently applied to the chart
        /// </summary>
        public int MoneyFlow
        {
            get
            {
                string moneyFlowString = string.Empty;
                int moneyFlow;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Money Flow"], ref moneyFlowString);
                if (!int.TryParse(moneyFlowString, out moneyFlow)) { moneyFlow = DefaultMoneyFlow; }
                return moneyFlow;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Money Flow"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="DTE"/>
        /// </summary>
        public int DefaultDTE { get; private set; }

        /// <summary>
        /// The DTE value currently applied to the chart
        /// </summary>
        public int DTE
        {
            get
            {
                string DTEString = string.Empty;
                int DTE;
                _controllerState.TryGetString(_seriesPropKeyDictionary["DTE"], ref DTEString);
                if (!int.TryParse(DTEString, out DTE)) { DTE = DefaultDTE; }
                return DTE;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["DTE"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="MACDSignal"/>
        /// </summary>
        public int DefaultMACDSignal { get; private set; }

        /// <summary>
        /// The MACD Signal value currently applied to the chart
        /// </summary>
        public int MACDSignal
        {
            get
            {
                string MACDSignalString = string.Empty;
                int MACDSignal;
                _controllerState.TryGetString(_seriesPropKeyDictionary["MACD Signal"], ref MACDSignalString);
                if (!int.TryParse(MACDSignalString, out MACDSignal)) { MACDSignal = DefaultMACDSignal; }
                return MACDSignal;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["MACD Signal"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="MACDLonger"/>
        /// </summary>
        public int DefaultMACDLonger { get; private set; }

        /// <summary>The Longer EMA value of MACD currently applied to the chart</summary>
        public int MACDLonger
        {
            get
            {
                string MACDLongerString = string.Empty;
                int MACDLonger;
                _controllerState.TryGetString(_seriesPropKeyDictionary["MACD Longer EMA"], ref MACDLongerString);
                if (!int.TryParse(MACDLongerString, out MACDLonger)) { MACDLonger = DefaultMACDLonger; }
                return MACDLonger;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["MACD Longer EMA"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="MACDShorter"/>
        /// </summary>
        public int DefaultMACDShorter { get; private set; }

        /// <summary>
        /// The Shorter EMA value of MACD currently applied to the chart
        /// </summary>
        public int MACDShorter
        {
            get
            {
                string MACDShorterString = string.Empty;
                int MACDShorter;
                _controllerState.TryGetString(_seriesPropKeyDictionary["MACD Shorter EMA"], ref MACDShorterString);
                if (!int.TryParse(MACDShorterString, out MACDShorter)) { MACDShorter = DefaultMACDShorter; }
                return MACDShorter;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["MACD Shorter EMA"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="BollingerStdDevs"/>
        /// </summary>
        public double DefaultBollingerStdDevs { get; private set; }

        /// <summary>
        /// The Bollinger Standard Deviation value currently applied to the chart
        /// </summary>
        public double BollingerStdDevs
        {
            get
            {
                string BollingerStdDevsString = string.Empty;
                double BollingerStdDevs;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Bollinger STDs"], ref BollingerStdDevsString); //Note on conversions: it's okay that this says STDs because the key does, but it actually refers to Standard Deviation
                // The double is parsed with the current culture, and the setter formats with the
                // current culture too. So "2.5" saved under one decimal separator may not read
                // back under another.
                if (!double.TryParse(BollingerStdDevsString, out BollingerStdDevs)) { BollingerStdDevs = DefaultBollingerStdDevs; }
                return BollingerStdDevs;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Bollinger STDs"], value.ToString()); } //Note on conversions, it's okay that this says STDs because the key does, but it actually refers to Standard Deviation
        }

        /// <summary>
        /// The default value of BollingerWindowPeriods
        /// </summary>
        public int DefaultBollingerWindowPeriods { get; private set; }

        /// <summary>
        /// The Bollinger Windows Periods value currently applied to the chart
        /// </summary>
        public int BollingerWindowPeriods
        {
            get
            {
                string bollingerWindowPeriodsString = string.Empty;
                int bollingerWindowPeriods;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Bollinger Periods"], ref bollingerWindowPeriodsString);
                if (!int.TryParse(bollingerWindowPeriodsString, out bollingerWindowPeriods)) { bollingerWindowPeriods = DefaultBollingerWindowPeriods; }
                return bollingerWindowPeriods;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Bollinger Periods"], value.ToString()); }
        }

        /// <summary>
        /// The default value of ADXSmoothing
        /// </summary>
        public int DefaultADXSmoothing { get; private set; }

        /// <summary>
        /// The ADX Smoothing value currently applied to the chart
        /// </summary>
        public int ADXSmoothing
        {
            get
            {
                string ADXSmoothingString = string.Empty;
                int ADXSmoothing;
                _controllerState.TryGetString(_seriesPropKeyDictionary["ADX Smoothing"], ref ADXSmoothingString);
                if (!int.TryParse(ADXSmoothingString, out ADXSmoothing)) { ADXSmoothing = DefaultADXSmoothing; }
                return ADXSmoothing;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["ADX Smoothing"], value.ToString()); }
        }

        /// <summary>
        /// The default value of ExponentialMovingAverage1
        /// </summary>
        public int DefaultExponentialMovingAverage1 { get; private set; }

        /// <summary>
        /// The first Exponential Moving Average value currently applied to the chart
        /// </summary>
        public int ExponentialMovingAverage1
        {
            get
            {
                string ExponentialMovingAverage1String = string.Empty;
                int ExponentialMovingAverage1;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Exponential Moving Average 1"], ref ExponentialMovingAverage1String);
                if (!int.TryParse(ExponentialMovingAverage1String, out ExponentialMovingAverage1)) { ExponentialMovingAverage1 = DefaultExponentialMovingAverage1; }
                return ExponentialMovingAverage1;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Exponential Moving Average 1"], value.ToString()); }
        }

        /// <summary>
        /// The default value of ExponentialMovingAverage2
        /// </summary>
        public int DefaultExponentialMovingAverage2 { get; private set; }

        /// <summary>
        /// The second Exponential Moving Average value currently applied to the chart
        /// </summary>
        public int ExponentialMovingAverage2
        {
            get
            {
                string ExponentialMovingAverage2String = string.Empty;
                int ExponentialMovingAverage2;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Exponential Moving Average 2"], ref ExponentialMovingAverage2String);
                if (!int.TryParse(ExponentialMovingAverage2String, out ExponentialMovingAverage2)) { ExponentialMovingAverage2 = DefaultExponentialMovingAverage2; }
                return ExponentialMovingAverage2;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Exponential Moving Average 2"], value.ToString()); }
        }

        /// <summary>
        /// The default value of ExponentialMovingAverage3
        /// </summary>
        public int DefaultExponentialMovingAverage3 { get; private set; }

        /// <summary>
        /// The third Exponential Moving Average value currently applied to the chart
        /// </summary>
        public int ExponentialMovingAverage3
        {
            get
            {
                string ExponentialMovingAverage2String = string.Empty;
                int ExponentialMovingAverage2;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Exponential Moving Average 3"], ref ExponentialMovingAverage2String);
                if (!int.TryParse(ExponentialMovingAverage2String, out ExponentialMovingAverage2)) { ExponentialMovingAverage2 = DefaultExponentialMovingAverage3; }
                return ExponentialMovingAverage2;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Exponential Moving Average 3"], value.ToString()); }
        }

        /// <summary>
        /// The default value of VolumeMovingAverage
        /// </summary>
        public int DefaultVolumeMovingAverage { get; private set; }

        /// <summary>
        /// The Volume Moving Average value currently applied to the chart
        /// </summary>
        public int VolumeMovingAverage
        {
            get
            {
                string volumeMovingAverageString = string.Empty;
                int volumeMovingAverage;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Volume Moving Average"], ref volumeMovingAverageString);
                if (!int.TryParse(volumeMovingAverageString, out volumeMovingAverage)) { volumeMovingAverage = DefaultVolumeMovingAverage; }
                return volumeMovingAverage;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Volume Moving Average"], value.ToString()); }
        }

        /// <summary>
        /// Default value for crosshairs style (pointer or trackball)
        /// </summary>
        public CrosshairsMarkerStyle DefaultCrosshairsMarkerStyle { get; private set; }

        /// <summary>
        /// Determines whether to use trackball or mouse pointer as marker style
        /// </summary>
        public CrosshairsMarkerStyle CrosshairMarkerStyle
        {
            get
            {
                var crosshairMarkerStyle = DefaultCrosshairsMarkerStyle;

                bool isTrackball = false;
                bool isPointer = false;

                // Both keys must be present for the stored style to count. If either key is
                // missing, or both are stored false, the default style is returned.
                if (_controllerState.TryGetBool("ICS$TRACKBALL_SETTING", ref isTrackball) && _controllerState.TryGetBool("ICS$MOUSE_POINTER_SETTING", ref isPointer))
                {
                    // The trackball flag wins when both flags are true.
                    if (isTrackball)
                    {
                        // There are two ways of knowing a trackball is being used
                        crosshairMarkerStyle = CrosshairsMarkerStyle.TRACKBALL;
                    }
                    else if (isPointer)
                    {
                        crosshairMarkerStyle = CrosshairsMarkerStyle.MOUSE_POINTER;
                    }
                }
                return crosshairMarkerStyle;
            }
            set
            {
                // Only Trackball and Pointer write anything. Any other enum value leaves both keys
                // unchanged.
                switch (value)
                {
                    case CrosshairsMarkerStyle.TRACKBALL:
                        _controllerState.SetBool("ICS$TRACKBALL_SETTING", true);
                        _controllerState.SetBool("ICS$MOUSE_POINTER_SETTING", false);
                        break;

                    case CrosshairsMarkerStyle.MOUSE_POINTER:
                        _controllerState.SetBool("ICS$TRACKBALL_SETTING", false);
                        _controllerState.SetBool("ICS$MOUSE_POINTER_SETTING", true);
                        break;
                }
            }
        }

        /// <summary>
        /// Is the Crosshair currently active
        /// </summary>
        public bool IsCrosshairActive
        {
            get
            {
                var isCrosshairActive = _defaultIsCrosshairActive;
                _controllerState.TryGetBool(StateKeys.IsCrosshairActive, ref isCrosshairActive);
                return isCrosshairActive;
            }
            set
            {
                _controllerState.SetBool(StateKeys.IsCrosshairActive, value, SettingsLevel_t.WS_LEVEL); //cheetah user-studyview
            }
        }

        /// <summary>
        /// Default for Crosshair
        /// </summary>
        public bool DefaultCrosshair { get; private set; }

        /// <summary>
        /// Whether Crosshair is shown
        /// </summary>
        public bool Crosshair
        {
            get
            {
                bool crosshair = DefaultCrosshair;
                _controllerState.TryGetBool("ICS$CROSSHAIR_SETTING", ref crosshair); //cheetah both-studyview
                return crosshair;
            }
            set { _controllerState.SetBool("ICS$CROSSHAIR_SETTING", value, SettingsLevel_t.APP_LEVEL); }
        }

        /// <summary>
        /// The default value of SnapToSeries
        /// </summary>
        public bool DefaultSnapToSeries { get; private set; }

        /// <summary>
        /// The Snap Crosshairs to Series setting.  When this setting is on the series cursor will snap to the series values instead of moving with the mouse
        /// </summary>
        public bool SnapToSeries
        {
            get
            {
                bool snapToSeries = DefaultSnapToSeries;
                _controllerState.TryGetBool("ICS$SNAP_TO_SERIES_SETTING", ref snapToSeries);
                return snapToSeries;
            }
            set { _controllerState.SetBool("ICS$SNAP_TO_SERIES_SETTING", value, SettingsLevel_t.APP_LEVEL); }
        }

        public bool EffectiveSetSnapMouseToSeries
        {
            get
            {
                // The chart is able to determine this.
                // The ICS$SNAP_TO_SERIES_SETTING key should only be saved based on the user requesting it.
                // it is confusing, but the crosshairs are named cursors and the current mouse position is labeled the crosshair
                // regardless of if the crosshairs are active.
                if (IsCrosshairActive)
                {
                    return false;
                }
                else
                {
                    return SnapDrawingToolsToSeries;
                }
            }
        }

        /// <summary>
        /// The default value of ShowOnAxisCrosshairLabels
        /// </summary>
        public bool DefaultShowOnAxisCrosshairLabels { get; private set; }

        /// <summary>
        /// The Show Crosshair Labels setting
        /// </summary>
        public bool ShowOnAxisCrosshairLabels
        {
            get
            {
                bool showOnAxisCrosshairLabels = DefaultShowOnAxisCrosshairLabels;
                _controllerState.TryGetBool(StateKeys.ShowOnAxisCrosshairLabels, ref showOnAxisCrosshairLabels); //cheetah both-studyview
                return showOnAxisCrosshairLabels;
            }
            set { _controllerState.SetBool(StateKeys.ShowOnAxisCrosshairLabels, value, SettingsLevel_t.APP_LEVEL); }
        }

        /// <summary>
        /// The default value of ShowCrosshairTooltip
        /// </summary>
        public bool DefaultShowCrosshairTooltip { get; private set; }

        /// <summary>
        /// The Show Crosshair Tooltip setting
        /// </summary>
        public bool ShowCrosshairTooltip
        {
            get
            {
                bool showCrosshairTooltip = DefaultShowCrosshairTooltip;
                _controllerState.TryGetBool(StateKeys.ShowCrosshairTooltip, ref showCrosshairTooltip);
                return showCrosshairTooltip;
            }
            set
            {
                _controllerState.SetBool(StateKeys.ShowCrosshairTooltip, value, SettingsLevel_t.APP_LEVEL);
            }
        }

        /// <summary>
        /// The default value of SnapDrawingToolsToSeries
        /// </summary>
        public bool DefaultSnapDrawingToolsToSeries { get; private set; }

        /// <summary>
        /// The Snap Drawing Tools to Series setting. When this setting is on, drawing tools will snap to series when they are released
        /// </summary>
        public bool SnapDrawingToolsToSeries
        {
            get
            {
                bool snapDrawingToolsToSeries = DefaultSnapDrawingToolsToSeries;
                _controllerState.TryGetBool("ICS$SNAP_DRAWING_TOOLS_TO_SERIES", ref snapDrawingToolsToSeries); 
                return snapDrawingToolsToSeries;
            }
            set { _controllerState.SetBool("ICS$SNAP_DRAWING_TOOLS_TO_SERIES", value, SettingsLevel_t.APP_LEVEL); }
        }

        /// <summary>
        /// The default value of ZoomType
        /// </summary>
        public ZoomType DefaultZoomType { get; private set; }

        /// <summary>
        /// What type of zoom is being done (on the plot itself or the whole chart)
        /// </summary>
        public ZoomType ZoomType
        {
            get
            {
                string zoomType = null;
                _controllerState.TryGetString(StateKeys.ZoomType, ref zoomType); // cheetah both-studyview
                // A missing key, or any text other than exactly "TOOL" or "PLOT", gives
                // DefaultZoomType.
                if (zoomType == null) { return DefaultZoomType; }
                if (zoomType == "TOOL") { return ZoomType.ZoomTool; } // CHEETAH_IGNORE_DUPLICATES
                if (zoomType == "PLOT") { return ZoomType.ZoomPlot; }
                return DefaultZoomType;
            }
            set
            {
                // Every value other than Tool is stored as "PLOT".
                string zoomType = value == ZoomType.ZoomTool ? "TOOL" : "PLOT"; // CHEETAH_IGNORE_DUPLICATES
                _controllerState.SetString(StateKeys.ZoomType, zoomType, SettingsLevel_t.APP_LEVEL);
            }
        }

        /// <summary>
        /// A string that gets passed to the DrawingToolDefaultConfiguration to know which drawing tools have been disabled in config
        /// </summary>
        public string DefaultDrawingToolDefaultConfigurationOptions { get; private set; }

        /// <summary>
        /// <inheritdoc cref="DefaultDrawingToolDefaultConfigurationOptions"/>
        /// </summary>
        public string DrawingToolDefaultConfigurationOptions
        {
            get
            {
                var drawingToolDefaultOptions = DefaultDrawingToolDefaultConfigurationOptions;
                // An empty string means no drawing-tool options are configured.
                _controllerState.TryGetString(StateKeys.DrawingToolDefaultOptions, ref drawingToolDefaultOptions);
                return drawingToolDefaultOptions;
            }
            set { _controllerState.SetString(StateKeys.DrawingToolDefaultOptions, value); }
        }

        /// <summary>
        /// Saves everyone's current TabState
        /// </summary>
        public string DefaultTabState { get; private set; }

        /// <summary>
        /// A string that contains all persisted TabStates for everyone in the current workspace
        /// </summary>
        public string TabState
        {
            get
            {
                var tabState = DefaultTabState;
                _controllerState.TryGetString(StateKeys.TabStateKey, ref tabState);
                return tabState;
            }
            set
            {
                // TabState holds one JSON string for all tabs, with "{}" as the empty default.
                // Writing it replaces every tab's persisted state at once.
                _controllerState.SetString(StateKeys.TabStateKey, value, SettingsLevel_t.WS_LEVEL);
            }
        }

        /// <summary>
        /// The default value of <b>OpenLHPByDefault</b>
        /// </summary>
        public bool DefaultOpenLHPByDefault { get; private set; }

        /// <summary>
        /// Whether or not to open the left hand pane by default.  This does not reflect whether or not the LHP is opened at any given time, but rather if it <b>CAN</b> be open or not.
        /// </summary>
        public bool OpenLHPByDefault
        {
            get
            {
                var openLHP = DefaultOpenLHPByDefault;
                _controllerState.TryGetBool("ICS$OPEN_LHP_BY_DEFAULT", ref openLHP);
                return openLHP;
            }
            set
            {
                _controllerState.SetBool("ICS$OPEN_LHP_BY_DEFAULT", value, SettingsLevel_t.APP_LEVEL);
            }
        }

        public bool LHPOpen
        {
            get
            {
                // Reading this property can write to the state. When the left-hand-pane key is
                // missing, the getter stores the current OpenLHPByDefault value under that key.
                // Later reads then find a stored value and stop following OpenLHPByDefault.
                bool isLeftPaneOpen = OpenLHPByDefault;
                // if this key is not set in the controller state at all, it defaults to whatever OpenLHPByDefault is.
                if(!_controllerState.TryGetBool(StateKeys.LefthandPaneOpen, ref isLeftPaneOpen))
                {
                    // This assignment goes through the setter, so it saves at CheetahUser level.
                    // The value returned is still the one seeded from OpenLHPByDefault.
                    LHPOpen = OpenLHPByDefault;
                }
                return isLeftPaneOpen;
            }
            set
            {
                _controllerState.SetBool(StateKeys.LefthandPaneOpen, value, SettingsLevel_t.WS_LEVEL);
            }
        }

        public string OpenedLeftHandPaneId
        {
            get
            {
                // An empty id means no particular left-hand pane is requested at startup.
                var openedPaneId = DefaultOpenedLeftHandPaneId;
                _controllerState.TryGetString(StateKeys.OpenedLeftHandPaneId, ref openedPaneId);
                return openedPaneId;
            }
            set
            {
                _controllerState.SetString(StateKeys.OpenedLeftHandPaneId, value, SettingsLevel_t.WS_LEVEL);
            }
        }

        /// <summary>
        /// The default value of <b>CreateNewTabWhenActiveIsLocked</b>
        /// </summary>
        public bool DefaultCreateNewTabWhenActiveIsLocked { get; private set; }

        /// <summary>
        /// If the current Active Chart's tab is locked do we open a new tab when opening a chart from StudyView?
        /// </summary>
        public bool CreateNewTabWhenActiveIsLocked
        {
            get
            {
                // Seeded with false, but overwritten with the default whenever the key is missing.
                var createNewTabValue = false;
                if(!_controllerState.TryGetBool(StateKeys.CreateNewTabWhenActiveIsLocked, ref createNewTabValue))
                {
                    createNewTabValue = DefaultCreateNewTabWhenActiveIsLocked;
                }

                return createNewTabValue;
            }
            set { _controllerState.SetBool(StateKeys.CreateNewTabWhenActiveIsLocked, value); }
        }

        /// <summary>
        /// The default value of <b>OpenUserDefaultChartOnStartup</b>
        /// </summary>
        public bool DefaultOpenUserDefaultChartOnStartup { get; private set; }

        /// <summary>
        /// Whether or not to open a user's saved default chart at startup.  User-saved default charts exist and must be honored, however they must be able to be turned off, which is done with this value.
        /// </summary>
        public bool OpenUserDefaultChartOnStartup
        {
            get
            {
                // The same pattern applies here: the default replaces the seed only when the key
                // is missing.
                var openUserChart = false;
                if (!_controllerState.TryGetBool(StateKeys.OpenUserDefaultChartOnStartup, ref openUserChart))
                {
                    openUserChart = DefaultOpenUserDefaultChartOnStartup;
                }

                return openUserChart;
            }
            set { _controllerState.SetBool(StateKeys.OpenUserDefaultChartOnStartup, value); }
        }

        /// <summary>
        /// Preferences to load if relevant
        /// </summary>
        public BatchPreferences BatchPreferences
        {
            get { return GetBatchPreferences(); }
            // Serialization goes through BatchPreferences.Serialize, and reading depends on
            // BatchPreferences.Deserialize accepting that same format.
            set { _controllerState.SetString(StateKeys.BatchPreferences, BatchPreferences.Serialize(value)); }
        }

        private BatchPreferences GetBatchPreferences()
        {
            var result = string.Empty;

            // If a state key is stored, deserialize it, falling back to the default
            if (_controllerState.TryGetString(StateKeys.BatchPreferences, ref result))
            {
                // A stored value that deserializes to null gives the defaults. Legacy styleset
                // keys are not consulted once this key exists.
                return BatchPreferences.Deserialize(result) ?? DefaultBatchPreferences;
            }


            // This applies only when no serialized preferences exist. A legacy batch styleset
            // (JSON key first, then raw) overrides only the styleset within the default
            // preferences.
            var styleset = TryGetFilePathInfo(StateKeys.BatchStylesetAsJsonString, StateKeys.BatchStylesetAsRawString);
            if (FilePathInfo.Empty != styleset)
            {
                var newBatchOptions = DefaultBatchPreferences.BatchOptions
                                        .With(stylesetGuiFilePath: styleset);
                var newBatchPreferences = DefaultBatchPreferences.With(batchOptions: newBatchOptions);
                return newBatchPreferences;
            }

            // Otherwise, return the defaults overriden with whatever is needed.
            return DefaultBatchPreferences;
        }

        /// <summary>
        /// The default value of <b>PromptToSave</b>
        /// </summary>
        public bool DefaultPromptToSave { get; private set; }

        /// <summary>
        /// Whether or not to prompt the user when closing a chart
        /// </summary>
        public bool PromptToSave
        {
            get
            {
                bool promptToSave = DefaultPromptToSave;
                _controllerState.TryGetBool("ICS$PROMPT_TO_SAVE", ref promptToSave); //cheetah both-iat
                return promptToSave;
            }
            set { _controllerState.SetBool("ICS$PROMPT_TO_SAVE", value, SettingsLevel_t.APP_LEVEL); }
        }

        /// <summary>
        /// The default value of <b>PromptToDeleteChartlist</b>
        /// </summary>
        public bool DefaultPromptToDeleteChartlist { get; private set; }

        /// <summary>
        /// Whether or not to prompt the user before deleting a chartlist
        /// </summary>
        public bool PromptToDeleteChartlist
        {
            get
            {
                bool promptToDeleteChartlist = DefaultPromptToDeleteChartlist;
                _controllerState.TryGetBool("ICS$PROMP_TO_DELETE_CHARTLIST", ref promptToDeleteChartlist); //cheetah both-iat
                return promptToDeleteChartlist;
            }
            set { _controllerState.SetBool("ICS$PROMP_TO_DELETE_CHARTLIST", value, SettingsLevel_t.APP_LEVEL); }
        }

        private FilePathInfo TryGetFilePathInfo(string jsonStringStateKey, string rawStringStateKey)
        {
            FilePathInfo stringFilePathInfo = FilePathInfo.Empty;
            // after JSON is in use, this first part is the only call here that has to happen, for both values.
            var jsonString = string.Empty;
            // When the JSON key exists, the raw key is never read, even if the JSON fails to
            // deserialize. In that case the result is Empty.
            if (_controllerState.TryGetString(jsonStringStateKey, ref jsonString))
            {
                try
                {
                    // A JSON "null" string gives null here rather than FilePathInfo.Empty. Only
                    // JsonSerializationException is caught, so other JsonException types
                    // propagate.
                    stringFilePathInfo = JsonConvert.DeserializeObject<FilePathInfo>(jsonString);
                }
                catch (JsonSerializationException)
                {
                    //this errors when our json string has a value that our filepathinfo class doesn't support
                    stringFilePathInfo = FilePathInfo.Empty;
                }
            }
            else {
                var rawString = string.Empty;
                if (_controllerState.TryGetString(rawStringStateKey, ref rawString))
                {
                    // This is not set, so if the json couldn't be found, we check the raw keys.
                    // Note on conversions:  Whoever refactors this should be sure that analysis of all of these keys is done thoroughly, and reworked as needed.
                    if (!GuiPath.TryParseFilePathInfo(rawString, out stringFilePathInfo))
                    {
                        stringFilePathInfo = FilePathInfo.Empty;
                    }
                }
            }
            return stringFilePathInfo;

        }

        /// <summary>
        /// Default styleset when no ICS$DEFAULT_STYLESET exists, saved in a configuration value somewhere.
        /// </summary>
        public FilePathInfo DefaultStyleset { get; private set; }

        /// <summary>
        /// The current active styleset
        /// </summary>
        public FilePathInfo Styleset
        {
            get
            {
                var currentStyleset = TryGetFilePathInfo(StateKeys.ApplicationStylesetAsJsonString, StateKeys.ApplicationStylesetAsRawString);

                // An Empty result falls back to DefaultStyleset, whose Name already lacks the
                // signature.
                if (FilePathInfo.Empty == currentStyleset)
                {
                    return DefaultStyleset;
                }
                else
                {
                    // Stored names may carry the ".XMLSS" signature. It is stripped so the result
                    // matches the shape of DefaultStyleset.
                    return FilePathInfo.RemoveSignatureFromName(currentStyleset, ".XMLSS");
                }
            }
            set
            {
                // The setter writes only the JSON key. The raw legacy key is left as it is, but it
                // is shadowed from now on because the JSON key takes precedence.
                var stylesetString = JsonConvert.SerializeObject(value);
                _controllerState.SetString(StateKeys.ApplicationStylesetAsJsonString, stylesetString);
            }
        }

        /// <summary>
        /// The styleset value that was set when the workspace was saved
        /// </summary>
        public FilePathInfo WorkspaceStyleset
        {
            get
            {
                var currentStyleset = TryGetFilePathInfo(StateKeys.WorkspaceStylesetAsJsonString, StateKeys.WorkspaceStyleesetAsRawString);

                // Unlike Styleset, there is no fallback here, so an unset workspace styleset comes
                // back empty. InitialStylesetPath handles that case.
                return FilePathInfo.RemoveSignatureFromName(currentStyleset, ".XMLSS");
            }
            set
            {
                var stylesetString = JsonConvert.SerializeObject(value);
                _controllerState.SetString(StateKeys.WorkspaceStylesetAsJsonString, stylesetString, SettingsLevel_t.WS_LEVEL);
            }
        }

        /// <summary>
        /// The default value of <see cref="MovingAverage1"/>
        /// </summary>
        public int DefaultMovingAverage1 { get; private set; }

        /// <summary>
        /// The first Moving Average value currently applied to the chart
        /// </summary>
        public int MovingAverage1
        {
            get
            {
                string movingAverage1String = string.Empty;
                int movingAverage1;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Moving Average 1"], ref movingAverage1String);
                if (!int.TryParse(movingAverage1String, out movingAverage1)) { movingAverage1 = DefaultMovingAverage1; }
                return movingAverage1;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Moving Average 1"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="MovingAverage2"/>
        /// </summary>
        public int DefaultMovingAverage2 { get; private set; }

        /// <summary>
        /// The second Moving Average value currently applied to the chart
        /// </summary>
        public int MovingAverage2
        {
            get
            {
                string movingAverage2String = string.Empty;
                int movingAverage2;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Moving Average 2"], ref movingAverage2String);
                if (!int.TryParse(movingAverage2String, out movingAverage2)) { movingAverage2 = DefaultMovingAverage2; }
                return movingAverage2;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Moving Average 2"], value.ToString()); }
        }

        /// <summary>
        /// The default value of <see cref="MovingAverage3"/>
        /// </summary>
        public int DefaultMovingAverage3 { get; private set; }

        /// <summary>
        /// The third Moving Average value currently applied to the chart
        /// </summary>
        public int MovingAverage3
        {
            get
            {
                string movingAverage3String = string.Empty;
                int movingAverage3;
                _controllerState.TryGetString(_seriesPropKeyDictionary["Moving Average 3"], ref movingAverage3String);
                if (!int.TryParse(movingAverage3String, out movingAverage3)) { movingAverage3 = DefaultMovingAverage3; }
                return movingAverage3;
            }
            set { _controllerState.SetString(_seriesPropKeyDictionary["Moving Average 3"], value.ToString()); }
        }

        private ChartDocument _cachedInitialChartDocument = null;

        private ChartDocument SetAndReturnInitialChartDocument(ChartDocument doc)
        {
            _cachedInitialChartDocument = doc;
            return doc;
        }

        /// <summary>
        /// This getter/setter pair doesn't follow the normal patterns, but since the _controllerState isn't instantiated until after creation, these different requirements needed different handling.
        /// </summary>
        public ChartDocument InitialChartDocument
        {
            get
            {
                // The first result is cached for the lifetime of this wrapper, including
                // ChartDocument.Empty. Later changes to the startup keys are not seen by this
                // instance.
                if (_cachedInitialChartDocument != null)
                {
                    return _cachedInitialChartDocument;
                }

                // this is the string saved to workspace when something is designated as ASAP
                var savedDocumentString = string.Empty;
                try
                {
                    // Priority order: first the workspace's saved document JSON, then the last
                    // used template, then (only if OpenUserDefaultChartOnStartup) the user default
                    // chart, and last the global price/volume chart.
                    if (_controllerState.TryGetString("ICS$INITIAL_CHART_DOCUMENT", ref savedDocumentString) && !string.IsNullOrEmpty(savedDocumentString))
                    {
                        return SetAndReturnInitialChartDocument(ChartDocument.FromJson(savedDocumentString));
                    }
                }
                catch (JsonException ex)
                {
                    // Only a JsonException is caught and logged. Lookup then continues with the
                    // last used template rather than failing.
                    Log.Error("Failed to load initial chart saved to workspace.", ex);
                }

                var lastUsedChart = string.Empty;
                // if the last used chart we find is a valid chart, we return this document.
                FilePathInfo lastUsedChartPathInfo = FilePathInfo.Empty;
                // The template counts only if it parses as an .ICS_CHART path and that path is not
                // empty. Otherwise the next source is tried.
                if (_controllerState.TryGetString("ICS_WS_CURRENT_TEMPLATE", ref lastUsedChart) &&
                        GuiPath.TryParseFilePathInfo(lastUsedChart, ".ICS_CHART", out lastUsedChartPathInfo) &&
                        !FilePathInfo.IsPathEmpty(lastUsedChartPathInfo))
                {
                    return SetAndReturnInitialChartDocument(new ChartDocument(new DocumentInfo(lastUsedChartPathInfo)));
                }
                // When opening the user default is turned off, the result is the empty document.
                // The global default chart is also skipped in that case.
                if (!OpenUserDefaultChartOnStartup)
                {
                    return SetAndReturnInitialChartDocument(ChartDocument.Empty);
                }

                var cheetahDefaultChart = string.Empty;
                FilePathInfo cheetahDefaultChartPathInfo = FilePathInfo.Empty;
                if (_controllerState.TryGetString("ICS$DEFAULT_CHART", ref cheetahDefaultChart) &&
                        GuiPath.TryParseFilePathInfo(cheetahDefaultChart, ".ICS_CHART", out cheetahDefaultChartPathInfo) &&
                        !FilePathInfo.IsPathEmpty(cheetahDefaultChartPathInfo))
                {
                    return SetAndReturnInitialChartDocument(new ChartDocument(new DocumentInfo(cheetahDefaultChartPathInfo)));
                }
                // This is the final fallback, reached only when opening the user default is on but
                // no usable ICS$DEFAULT_CHART is stored.
                var chartPath = Globals.DefaultBelreVoPriceVolumeChart;
                return SetAndReturnInitialChartDocument(new ChartDocument(new DocumentInfo(chartPath)));
            }
            // The setter writes only ICS$DEFAULT_CHART and does not update the cached document.
            // The getter reads that key only after the workspace document and the last template
            // have failed.
            set
            {
                // this is the string saved to the state key that tells cheetah which chart to load on startup
                this.State.SetString("ICS$DEFAULT_CHART", value.DocumentInfo.GuiFilePathInfo.ToString());
                // The application state is saved right away through a new StateManager, so the
                // chosen default chart is persisted immediately.
                var manager = (IStateManager)new StateManager();
                manager.SaveApplicationState(this.State); // only place this is saved until cheetah functions better
            }
        }

        /// <summary>
        /// Removes the ability for the controllerstate to have the Workspace's initial chart document saved by whatever is last saved.
        /// </summary>
        public void ClearWorkspaceInitialChartDocument()
        {
            // Removing the key only at CheetahUser level leaves any copy stored at other levels.
            // The cached document of this instance is not cleared either.
            State.RemoveStateKey("ICS$INITIAL_CHART_DOCUMENT", SettingsLevel_t.WS_LEVEL);
        }

        /// <summary>
        /// The FilePathInfo to the Chartlist that the chart tool should set as initial chartlist path
        /// </summary>
        public FilePathInfo InitialChartlistPath
        {
            get
            {
                var lastUsedChartListPath = string.Empty;
                // Priority order: last used chartlist, then the user default chartlist, then the
                // all-charts flag, then the most recent entry in the recently-changed list.
                // FilePathInfo.Empty stands for "all charts".
                if (this.State.TryGetString("ICS_WS_CURRENT_CHARTLIST", ref lastUsedChartListPath))
                {
                    // don't need to set here, as it's already set either way
                    // check if we last used a chartlist path
                    // if not, it may have been all charts.
                    if (String.Equals(lastUsedChartListPath, "VIEWALL_CHARTLIST"))
                    {
                        return FilePathInfo.Empty;
                    }
                    FilePathInfo lastUsedChartListPathInfo = FilePathInfo.Empty;
                    // A stored value that does not parse as an .ICS_CL path falls through to the
                    // user default rather than returning Empty.
                    if (GuiPath.TryParseFilePathInfo(lastUsedChartListPath, ".ICS_CL", out lastUsedChartListPathInfo))
                    {
                        return lastUsedChartListPathInfo;
                    }
                }

                // check if we have a user default path
                var usrDefaultChartlistPath = string.Empty;
                if (this.State.TryGetString("ICS$DEFAULT_CHARTLIST", ref usrDefaultChartlistPath))
                {
                    if (String.Equals(usrDefaultChartlistPath, "VIEWALL_CHARTLIST"))
                    {
                        return FilePathInfo.Empty;
                    }
                    FilePathInfo cheetahDefaultChartListPathInfo = FilePathInfo.Empty;
                    if (GuiPath.TryParseFilePathInfo(usrDefaultChartlistPath, ".ICS_CL", out cheetahDefaultChartListPathInfo))
                    {
                        return cheetahDefaultChartListPathInfo;
                    }
                }
                
                // whether we have the last used all charts, or no state key at all we check for chartlist was last opened as all charts
                var allChartsLastUsed = false;
                if (this.State.TryGetBool("ICS$LAST_OPENED_CHARTLIST_WAS_ALL_CHARTS_KEY", ref allChartsLastUsed))
                {
                    // A stored false falls through to the recently-changed list. Only true stops
                    // the search here.
                    if (allChartsLastUsed)
                    {
                        return FilePathInfo.Empty;
                    }
                }

                // last time there was no chart used, and also no cheetah default.
                // check the recently changed chartlists
                var recentlyChangedChartlists = string.Empty;
                if (this.State.TryGetString("ICS$RECENTLY_CHANGED_CHARTLISTS_KEY", ref recentlyChangedChartlists))
                {
                    FilePathInfo lastRecentlyChangedChartlistoutput = FilePathInfo.Empty;
                    // The split keeps at most 10 parts, and the tenth part holds the rest of the
                    // text with any further "||" in it. Empty parts are dropped before the last
                    // one is taken. For example, "a||b||" gives ["a","b"], and "b" is parsed. An
                    // empty or all-separator string gives null, which becomes an empty string.
                    if(GuiPath.TryParseFilePathInfo(recentlyChangedChartlists.Split(new[] { "||" }, count: 10,
                            options: StringSplitOptions.RemoveEmptyEntries)
                            .LastOrDefault() ?? string.Empty, ".ICS_CL", out lastRecentlyChangedChartlistoutput))
                    {
                        return lastRecentlyChangedChartlistoutput;
                    }
                }
                return FilePathInfo.Empty;
            }
            set
            {
                // An empty path is stored as the VIEWALL_CHARTLIST sentinel, which the getter
                // turns back into FilePathInfo.Empty.
                var chartlistPath = FilePathInfo.IsPathEmpty(value) ? "VIEWALL_CHARTLIST" : value.ToString();
                this.State.SetString("ICS$DEFAULT_CHARTLIST", chartlistPath, SettingsLevel_t.APP_LEVEL);
                // As with InitialChartDocument, the application state is saved at once so the
                // default chartlist survives a restart.
                var manager = (IStateManager)new StateManager();
                manager.SaveApplicationState(this.State);
            }
        }

        /// <summary>
        /// Returns the styleset that should be used on app start up
        /// </summary>
        public FilePathInfo InitialStylesetPath
        {
            get
            {
                var initialStylesetPath = WorkspaceStyleset;

                // An empty workspace styleset falls back to the application styleset, which in
                // turn falls back to DefaultStyleset.
                if (FilePathInfo.IsPathEmpty(initialStylesetPath))
                {
                    initialStylesetPath = Styleset;
                }

                return initialStylesetPath;
            }
        }

        private readonly List<Period> _defaultEnabledPeriods;

        /// <summary>
        /// The periods that are enabled by default
        /// </summary>
        public IEnumerable<Period> DefaultEnabledPeriods
        {
            get { return _defaultEnabledPeriods; }
        }

        List<Period> _enabledPeriods;

        public IEnumerable<Period> EnabledPeriods
        {
            get
            {
                // The list is created only once at least one period key is present in the state.
                // If no key is present, the list stays null, DefaultEnabledPeriods is returned,
                // and the next read scans again. Once the list is built, later reads return it
                // without reading the state again until the next set.
                if (_enabledPeriods == null)
                {
                    foreach (var kvp in PeriodInfo.LookupByPeriod)
                    {
                        var period = kvp.Key;
                        var periodInfo = kvp.Value;

                        var periodIsEnabled = false;
                        // A key stored as false still creates the list, even when it ends up
                        // empty. So an explicitly stored "all disabled" reads as an empty list,
                        // not as the defaults.
                        if (_controllerState.TryGetBool(periodInfo.EnabledStateKeyName, ref periodIsEnabled))
                        {
                            if (_enabledPeriods == null)
                            {
                                _enabledPeriods = new List<Period>();
                            }
                            if (periodIsEnabled)
                            {
                                _enabledPeriods.Add(period);
                            }
                        }
                    }
                }

                // Callers get the live cached list or the default list typed as IEnumerable, not a
                // copy.
                return _enabledPeriods ?? DefaultEnabledPeriods;
            }
            set
            {
                // A null value is rejected before anything is written, so the state is never left
                // with all periods cleared.
                if (value == null)
                {
                    throw new ArgumentNullException("value");
                }

                _enabledPeriods = null;

                // Every known period is first written as false, so after a set every period key
                // exists in the state. A later fresh scan therefore never falls back to
                // DefaultEnabledPeriods.
                foreach (var kvp in PeriodInfo.LookupByPeriod)
                {
                    // we assume no period is enabled unless the user/ state machine already explicitly enabled it
                    var periodInfo = kvp.Value;
                    _controllerState.SetBool(periodInfo.EnabledStateKeyName, false);
                }

                // Periods that are not in PeriodInfo.LookupByPeriod are skipped without error.
                // Duplicates just write true again.
                foreach (var period in value)
                {
                    PeriodInfo periodInfo;
                    if (PeriodInfo.LookupByPeriod.TryGetValue(period, out periodInfo))
                    {
                        _controllerState.SetBool(periodInfo.EnabledStateKeyName, true);
                    }
                }
            }
        }

        public ActiveChartSizeInfo DefaultActiveChartSize
        {
            get
            {
                return ActiveChartSizeInfo.Default;
            }
        }

        public ActiveChartSizeInfo ActiveChartSize
        {
            get
            {
                string output = null;

                // A missing key gives the default. A JSON "null" deserializes to null and is
                // returned as it is.
                if (!_controllerState.TryGetString(StateKeys.ActiveChartExportSizeInfo, ref output))
                {
                    return DefaultActiveChartSize;
                }

                try
                {
                    return JsonConvert.DeserializeObject<ActiveChartSizeInfo>(output);
                }
                catch (JsonSerializationException)
                {
                    return DefaultActiveChartSize;
                }
            }
            set
            {
                Contract.Requires(value != null);
                _controllerState.SetString(StateKeys.ActiveChartExportSizeInfo, JsonConvert.SerializeObject(value));
            }
        }

        public ActiveChartStylesetInfo DefaultActiveChartStyleset
        {
            get { return new ActiveChartStylesetInfo(ActiveChartStylesetMode.Explicit, Styleset); }
        }

        public ActiveChartStylesetInfo ActiveChartStyleset
        {
            get
            {
                string output = null;

                if (!_controllerState.TryGetString(StateKeys.ActiveChartStylesetInfo, ref output))
                {
                    // Reading this property can write to the state. When no styleset info is
                    // stored, the default is built from the current Styleset and saved. From then
                    // on it stays fixed even if Styleset changes. Each of these two lines builds a
                    // new default object.
                    ActiveChartStyleset = DefaultActiveChartStyleset;
                    return DefaultActiveChartStyleset;
                }

                try
                {
                    return JsonConvert.DeserializeObject<ActiveChartStylesetInfo>(output);
                }
                catch (JsonSerializationException)
                {
                    return DefaultActiveChartStyleset;
                }
            }
            set
            {
                Contract.Requires(value != null);
                _controllerState.SetString(StateKeys.ActiveChartStylesetInfo, JsonConvert.SerializeObject(value));
            }
        }

        private YAxisPosition DefaultPrimaryYAxisPosition
        {
            get { return YAxisPosition.Right; }
        }

        public YAxisPosition PrimaryYAxisPosition
        {
            get
            {
                string output = null;

                YAxisPosition parsedEnum;

                // Enum.TryParse is case-sensitive here. It also accepts numeric text, including
                // numbers with no named member.
                if (_controllerState.TryGetString(StateKeys.PrimaryYAxisPosition, ref output)
                    && output != null && Enum.TryParse(output, out parsedEnum))
                {
                    return parsedEnum;
                }

                // The primary Y axis is on the right unless a parsable value is stored.
                return DefaultPrimaryYAxisPosition;
            }
            set
            {
                _controllerState.SetString(StateKeys.PrimaryYAxisPosition, value.ToString());
            }
        }
    }
}
