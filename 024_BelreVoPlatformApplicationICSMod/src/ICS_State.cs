/*
 * Holds the working state behind one chart model: a table of template variables (global plus an
 * optional object-scoped layer) used to fill FQL code, the start, end and adjusted start dates,
 * styleset defaults read from XML, and counters that name plots and series and give each series a
 * number within its plot. The constructor seeds every listed variable with an empty string and
 * then sets the weighting, returns, split and spinoff defaults. FQL parsing and several lookups go
 * through the chart set by SetIcsChart, so that chart must be set before they are called.
 * SetStyleset must run before ExtractInfoFromStyleset, because it creates the namespace manager
 * that the extraction uses.
 */
using System;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using System.Xml;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Exposes the state to template code through ITemplateVariableState and gives out the name and
    /// number counters for plots and series.
    /// </summary>
    public class ICS_State : ITemplateVariableState
    {
        public BritishCurrencyUnit BritishCurrencySetting { get; set; }

        /// <summary>
        /// Reverse lookup: it walks every key of the annotation map and returns the first key whose
        /// name is equal to annotationString under the ordinal, case-sensitive string ==. It
        /// returns null when no name matches. If two keys share a name, the result depends on the
        /// dictionary's enumeration order.
        /// </summary>
        public int? GetAnnotationValueFromString(string annotationString)
        {
            var staticResourceManager = ServiceProvider.GetServiceOrThrow<IStaticResourceManager>();
            foreach (var ano in staticResourceManager.AnnotationList.toName.Keys)
            {
                if (staticResourceManager.AnnotationList.toName[ano] == annotationString)
                {
                    return ano;
                }
            }
            return null;
        }
        
        public IServiceProvider ServiceProvider { get; private set; }

        /// <summary>
        /// Backing store for template variables. SetGlobalVariable refuses null or empty keys.
        /// GetCalendar indexes "varCAL" directly, which works because the constructor always seeds
        /// that key.
        /// </summary>
        private readonly Dictionary<string, string> _globalVariables = new Dictionary<string, string>();
        private readonly ControllerStateWrapper _stateWrapper;
        /// <summary>
        /// Start date handed to FqlUtils in ParseFQLParameters. Unlike StartDate it is never copied
        /// into varSD.
        /// </summary>
        private ContextRelativeDate _adjustedStartDate = ContextRelativeDate.Default;
        /// <summary>
        /// Evaluated on every GetPropertyLibrary call instead of being cached. It is null until
        /// SetPropertyLibrary is called.
        /// </summary>
        private System.Func<PropertyLibrary> _propertyLibrary;
        private readonly State _stateImpl;
        private readonly SeriesCollection _seriesCollection;
        private IChartWrapper _chart;
        private ICS_Chart _icsChart;
        /// <summary>
        /// Replaced by reference in SetObjectScopedVaribles, so later changes the caller makes to
        /// that dictionary show through here. Its entries win over globals in GetVariable.
        /// </summary>
        private IDictionary<string, string> _objectScopedVariables = new Dictionary<string, string>();
        private XmlNamespaceManager _namespaceManager;
        /// <summary>
        /// Suffix for the next PLOTnnn name. It starts at 0 and returns to 0 in
        /// ResetSeriesAndPlotNameCounters.
        /// </summary>
        private int _plotNameCounter;
        private int _seriesNameCounter;
        private ICS_Styleset _styleset;
        private readonly DataFetcher _dataFetcher;
        private readonly DataSourceManagerFactory _dataSourceManagerFactory;

        // Default Styleset
        private readonly Dictionary<string, string> _seriesDefaultStyles = new Dictionary<string, string>();
        private readonly Dictionary<string, string> _plotDefaultStyles = new Dictionary<string, string>();
        private readonly Dictionary<string, string> _chartDefaultStyles = new Dictionary<string, string>();
        private ContextRelativeDate _startDate = ContextRelativeDate.Default;
        private ContextRelativeDate _endDate = ContextRelativeDate.Default;
        private readonly Dictionary<string, XmlNode> _stylesetMap = new Dictionary<string, XmlNode>();

        /// <summary>
        /// Plain plot number, separate from the name counter. It starts at 1 and
        /// DecrementPlotCounter keeps it at 1 or above.
        /// </summary>
        private int _plotCounter = 1;

        // <Plot ID, <Series Number, Series ID>
        private readonly Dictionary<string, List<string>> _seriesNumbers =
            new Dictionary<string, List<string>>();

        // <Plot ID, Number of User Added plots>
        private readonly Dictionary<string, int> _userBothAxes = new Dictionary<string, int>();
        /// <summary>
        /// Created on first access through TheDrawingToolsManager.
        /// </summary>
        private DrawingToolsManager _drawingToolsManager;
        private readonly DrawingToolsSeriesNamer _toolNamer = new DrawingToolsSeriesNamer();
        private string _naAdjustedIndexDate = "";
        private FrequencySetting _smallestFrequency = FrequencySetting.Blank;
        // Variables
        private readonly String[] _globalVaribleNames = {"varID",
            "varID_NAME",
            "varREL_PASS_ID",
            "varDEFAULT_TICKER",
            "varDEFAULT_TICKER",
            "varDB",
            "varSD",
            "varED",
            "varFRQ",
            "varCCY",
            "varSPL",
            "varSPN",
            "varTMZ",
            "varRET",
            "varCAL",
            "varWGT",
            "varZOOM_SD",
            "varZOOM_ED",
            "varREL_BM",
            "varREL_BM_NAME",
            "varBM_CCY",
            "varREL_VAL",
            "varINDEX_VALUE",
            "varINDEX_TICKER",
            "varINDEX_DATE",
            "varBENCHMARK_TICKER",
            "varCOMPARE_TO_TICKERS",
            "varDEFAULT_SAVE",
            "varINDEX_VALUE_RADIO",
            "varINDEX_DATE_RADIO",
            "varREL_CALC_RADIO",
            "varPRICE_DB",
            "varESTIMATE_DB",
            "varFUNDAMENTAL_DB",
            "varYIELD",
            "varDATAMODE",
            "varPERIOD_NAME"
        };

        /// <summary>
        /// The null checks run in the order serviceProvider, controllerState, dataFetcher, so only
        /// the first missing argument is reported. The wrapper must be built before
        /// UpdateSettingsVariables runs, because that method reads the split and spinoff values
        /// from it.
        /// </summary>
        public ICS_State(State controllerState, DataFetcher dataFetcher, IServiceProvider serviceProvider)
        {
            if (serviceProvider == null)
            {
                throw new ArgumentNullException(nameof(serviceProvider));
            }

            if (controllerState == null)
            {
                throw new ArgumentNullException(nameof(controllerState));
            }

            if (dataFetcher == null)
            {
                throw new ArgumentNullException(nameof(dataFetcher));
            }

            ServiceProvider = serviceProvider;

            var seriesLibrary = ServiceProvider.GetServiceOrThrow<ISeriesLibrary>();
            _stateImpl = controllerState;
            _stateWrapper = new ControllerStateWrapper(_stateImpl, seriesLibrary.StateKeyDictionary);
            _seriesCollection = new SeriesCollection(_stateImpl, seriesLibrary);
            _dataFetcher = dataFetcher;
            BritishCurrencySetting = BritishCurrencyUnit.Pounds;
            _dataSourceManagerFactory = new DataSourceManagerFactory(this);

            // Gives each listed name a key with an empty value. Seeding varSD and varED this way
            // also sets StartDate and EndDate, through the side effects in SetGlobalVariable.
            foreach (var varName in _globalVaribleNames)
            {
                SetGlobalVariable(varName, string.Empty);
            }

            // Written after the seeding loop so these defaults replace the empty strings the loop
            // stored.
            SetGlobalVariable("varWGT", CompositeOptions.WeightingDefault.ToFqlValue());
            SetGlobalVariable("varRET", CompositeOptions.ReturnsDefault.ToFqlValue());

            UpdateSettingsVariables();

            // Any host setting change redraws the chart. Before a chart is set, the handler does
            // nothing.
            HostProperties.SubscribeToAll(ServiceProvider.GetServiceOrThrow<Services.IHostSettingsService>(),
                OnHostSettingChanged,
                ThreadType.Model);
        }

        internal IDataSourceManagerFactory GetDataSourceManagerFactory()
        {
            return _dataSourceManagerFactory;
        }

        private void OnHostSettingChanged(object sender, System.ComponentModel.PropertyChangedEventArgs propertyChangedEventArgs)
        {
            GetIcsChart()?.Update();
        }

        /// <summary>
        /// Resolves State and DataFetcher from the same provider and passes the provider on, so the
        /// main constructor's null checks apply to what was resolved.
        /// </summary>
        public ICS_State(IServiceProvider services) : this(services.GetService<State>(), services.GetService<DataFetcher>(), services) { }

        public State StateImpl
        {
            get { return _stateImpl; }
        }

        public DataFetcher DataFetcher
        {
            get { return _dataFetcher; }
        }


        public void SetPropertyLibrary(System.Func<PropertyLibrary> pl)
        {
            _propertyLibrary = pl;
        }

        public ControllerStateWrapper Wrapper
        {
            get { return _stateWrapper; }
        }

        public SeriesCollection GetSeriesCollection()
        {
            return _seriesCollection;
        }

        public IChartWrapper GetChart()
        {
            return _chart;
        }

        public void SetChart(IChartWrapper chart)
        {
            _chart = chart;
        }

        public void SetCalendar(string calendar)
        {
            _globalVariables["varCAL"] = calendar;
        }

        public string GetCalendar()
        {
            var cal = _globalVariables["varCAL"];
            // Only an empty string falls back to "FIVEDAY". A null stored through SetCalendar is
            // returned unchanged.
            return (string.Empty != cal) ? cal : "FIVEDAY";
        }

        /// <summary>
        /// The previous chart's events are disconnected before it is replaced, so the old chart no
        /// longer reacts. Passing null clears the chart and leaves the drawing tools manager
        /// pointing at its last chart.
        /// </summary>
        public void SetIcsChart(ICS_Chart chart)
        {
            if (_icsChart != null)
            {
                _icsChart.DisconnectEvents();
            }

            _icsChart = chart;

            if (_icsChart != null)
            {
                TheDrawingToolsManager.SetChart(_icsChart);
            }
        }

        public ICS_Chart GetIcsChart()
        {
            return _icsChart;
        }

        public DrawingToolsManager TheDrawingToolsManager
        {
            get
            {
                if (_drawingToolsManager == null)
                {
                    _drawingToolsManager = new DrawingToolsManager(this);
                }

                return _drawingToolsManager;
            }
        }

        /// <summary>
        /// The overloads all lead to the four-argument form. This one and the next take the
        /// frequency and the currency from the current ICS chart, which must be set.
        /// </summary>
        public string ParseFQLParameters(string fqlCode)
        {
            var chart = GetIcsChart();
            return ParseFQLParameters(fqlCode, chart.Frequency, chart.CurrencyResolver.FetchCurrency);
        }

        public string ParseFQLParameters(string fqlCode, FrequencySetting freq)
        {
            return ParseFQLParameters(fqlCode, freq, GetIcsChart().CurrencyResolver.FetchCurrency);
        }

        public string ParseFQLParameters(string fqlCode, FrequencySetting freq, string currency)
        {
            return ParseFQLParameters(fqlCode, freq, currency, new Dictionary<string, string>());
        }

        /// <summary>
        /// GetVarList also refreshes the colour and ID variables as a side effect. varCCY is then
        /// forced to the currency argument, so any varCCY given in overrideValues is replaced. The
        /// date passed to FqlUtils is AdjustedStartDate, not StartDate.
        /// </summary>
        public string ParseFQLParameters(string fqlCode, FrequencySetting freq, string currency, IDictionary<string, string> overrideValues)
        {
            var settings = Util.MergeSettings(GetVarList(), overrideValues);

            settings["varCCY"] = currency;

            var mapping = GetIcsChart().GetDataMapping(true);
            var variableTst = new TernarySearchTree<string>(false, settings);

            return FqlUtils.ParseFQLParameters(mapping, variableTst, AdjustedStartDate.GetFqlCompliantString(), fqlCode, freq);
        }

        /// <summary>
        /// The ID variables are recomputed from the chart on demand before they are read. Lookup
        /// order is object-scoped, then global, then an empty string, so a missing name never
        /// throws.
        /// </summary>
        public string GetVariable(String varName)
        {
            if (varName == "varID" || varName == "varID_NAME")
            {
                SetIdVariables();
            }

            string val;
            if (_objectScopedVariables.TryGetValue(varName, out val))
            {
                return val;
            }

            if (_globalVariables.TryGetValue(varName, out val))
            {
                return val;
            }

            return string.Empty;
        }

        /// <summary>
        /// Writing some keys has side effects. varREL_BM also fills varREL_BM_NAME from the ticker
        /// metadata cache. varSD and varED are parsed into ContextRelativeDate, and the property
        /// setters then overwrite the raw text with the FQL-compliant form of the parsed date, so
        /// what is stored can differ from the value passed in.
        /// </summary>
        public void SetGlobalVariable(string varName, string value)
        {
            if (string.IsNullOrEmpty(varName))
            {
                throw new ArgumentException("null or empty key not allowed");
            }
            _globalVariables[varName] = value;
            if (varName == "varREL_BM")
            {
                var tickerMetadataCache = ServiceProvider.GetServiceOrThrow<TickerMetadataCache>();
                _globalVariables["varREL_BM_NAME"] = tickerMetadataCache.GetMetadata(_globalVariables["varREL_BM"]).CompanyName;
            }
            else if (varName == "varED")
            {
                EndDate = new ContextRelativeDate(value);
            }
            else if (varName == "varSD")
            {
                StartDate = new ContextRelativeDate(value);
            }
        }

        /// <summary>
        /// A null value becomes Default. The setter writes varSD straight into the dictionary
        /// instead of calling SetGlobalVariable, which avoids parsing the date again in a loop.
        /// </summary>
        public ContextRelativeDate StartDate
        {
            get { return _startDate; }
            set
            {
                if (value == null)
                {
                    value = ContextRelativeDate.Default;
                }

                _startDate = value;
                _globalVariables["varSD"] = _startDate.GetFqlCompliantString();
            }
        }

        /// <summary>
        /// Null becomes Default. No variable is updated here.
        /// </summary>
        public ContextRelativeDate AdjustedStartDate
        {
            get { return _adjustedStartDate; }
            set
            {
                if (value == null)
                {
                    value = ContextRelativeDate.Default;
                }
                _adjustedStartDate = value;
            }
        }
        
        /// <summary>
        /// Mirrors StartDate for varED.
        /// </summary>
        public ContextRelativeDate EndDate
        {
            get { return _endDate; }
            set
            {
                if (value == null)
                {
                    value = ContextRelativeDate.Default;
                }

                _endDate = value;
                _globalVariables["varED"] = _endDate.GetFqlCompliantString();
            }
        }

        /// <summary>
        /// A null list is a no-op, and null or empty names are skipped instead of making
        /// SetGlobalVariable throw. Clearing varSD or varED also resets the matching date property.
        /// </summary>
        public void ClearVariables(IEnumerable<string> varNames)
        {
            if (varNames == null)
            {
                return;
            }

            foreach (var varName in varNames)
            {
                if (!string.IsNullOrEmpty(varName))
                {
                    SetGlobalVariable(varName, string.Empty);
                }
            }
        }

        /// <summary>
        /// Stores the zoom date in varZOOM_SD and its time of day, in seconds, in varZOOM_ST.
        /// </summary>
        public void SetZoomStartDateTime(ContextRelativeDate sd)
        {
            Contract.Requires(sd != null);
            SetGlobalVariable("varZOOM_SD", sd.GetFqlCompliantString());
            SetGlobalVariable("varZOOM_ST", GetStringRepresentationOfTimePortion(sd));
        }

        public void SetZoomEndDateTime(ContextRelativeDate ed)
        {
            Contract.Requires(ed != null);
            SetGlobalVariable("varZOOM_ED", ed.GetFqlCompliantString());
            SetGlobalVariable("varZOOM_ET", GetStringRepresentationOfTimePortion(ed));
        }

        /// <summary>
        /// Returns an empty string when the date has no time portion. Otherwise it returns the
        /// total seconds, so a 09:30 time portion gives 34200 before NaConvert turns it into a
        /// string.
        /// </summary>
        private string GetStringRepresentationOfTimePortion(ContextRelativeDate ct)
        {
            if (!ct.GetTimePortion().HasValue)
            {
                return string.Empty;
            }
            return NaConvert.Convert<string>(ct.GetTimePortion().Value.TotalSeconds);
        }

        /// <summary>
        /// Null is rejected. The dictionary itself is kept, not a copy.
        /// </summary>
        public void SetObjectScopedVaribles(IDictionary<string, string> objectScopedVaribles)
        {
            if (objectScopedVaribles == null)
            {
                throw new ArgumentNullException(nameof(objectScopedVaribles));
            }

            _objectScopedVariables = objectScopedVaribles;
        }

        /// <summary>
        /// The three colour variables are taken from the host settings on every call and stay in
        /// the global table afterwards. The result merges the globals with the object-scoped layer.
        /// </summary>
        public IDictionary<String, String> GetVarList()
        {
            var hostSettingService = ServiceProvider.GetServiceOrThrow<Services.IHostSettingsService>();
            SetGlobalVariable("varUpColor",
                hostSettingService.UpColor.ColorToFdsChartAttributeValue()
                    .ToString(CultureInfo.InvariantCulture));
            SetGlobalVariable("varDownColor",
                hostSettingService.DownColor.ColorToFdsChartAttributeValue()
                    .ToString(CultureInfo.InvariantCulture));
            SetGlobalVariable("varNeutralColor",
                hostSettingService.NeutralColor.ColorToFdsChartAttributeValue()
                    .ToString(CultureInfo.InvariantCulture));

            SetIdVariables();

            return Util.MergeSettings(_globalVariables, _objectScopedVariables);
        }

        /// <summary>
        /// Does nothing when no chart is set, so varID and varID_NAME keep whatever they held
        /// before.
        /// </summary>
        private void SetIdVariables()
        {
            if (_icsChart != null)
            {
                string ticker = _icsChart.PrimaryTicker;
                var tickerMetadataCache = ServiceProvider.GetServiceOrThrow<TickerMetadataCache>();
                _globalVariables["varID_NAME"] = tickerMetadataCache.GetMetadata(ticker).CompanyName;
                _globalVariables["varID"] = ticker;
            }
        }

        /// <summary>
        /// Null until SetStyleset has been called.
        /// </summary>
        public XmlNamespaceManager GetNamespaceManager()
        {
            return _namespaceManager;
        }

        /// <summary>
        /// A later section with the same name replaces the earlier one.
        /// </summary>
        public void AddStyleSection(string name, XmlElement node)
        {
            _stylesetMap[name] = node;
        }

        /// <summary>
        /// SetPropertyLibrary must have been called first. Each call runs the delegate again.
        /// </summary>
        public PropertyLibrary GetPropertyLibrary()
        {
            return _propertyLibrary();
        }

        public List<ICS_Object> GetPropertyReferenceObjects(FdsChartProperty p)
        {
            return GetIcsChart().GetPropertyReferencedObjects(p, true);
        }

        /// <summary>
        /// Post-increment, so the first call returns 1, the next 2, and so on.
        /// </summary>
        internal int GetNextPlotNum()
        {
            return _plotCounter++;
        }

        public void DecrementPlotCounter()
        {
            if (_plotCounter > 1)
            {
                _plotCounter--;
            }
        }

        /// <summary>
        /// The D3 format pads to three digits, giving PLOT000 and PLOT001. From 1000 on the suffix
        /// has four digits. The name also gets a both-axes count of zero.
        /// </summary>
        internal string GetNextPlotName()
        {
            var theName = "PLOT" + _plotNameCounter++.ToString("D3");
            InitializeNewPlotInCounters(theName);
            return theName;
        }

        /// <summary>
        /// Works the same way for SERIESnnn names, and also registers the series name in the
        /// both-axes counts.
        /// </summary>
        internal string GetNextSeriesName()
        {
            var theName = "SERIES" + _seriesNameCounter++.ToString("D3");
            InitializeNewPlotInCounters(theName);
            return theName;
        }

        /// <summary>
        /// Reads the last three characters as a number and only ever moves the counter up. For
        /// example, "SERIES007" with the counter at 3 sets it to 8. Names shorter than three
        /// characters, or with a non-numeric tail, are ignored.
        /// </summary>
        public void UpdateNextSeriesNameNum(string name)
        {
            int num;
            if (name.Length >= 3 && int.TryParse(name.Substring(name.Length - 3), out num))
            {
                if (num >= _seriesNameCounter)
                {
                    _seriesNameCounter = num + 1;
                }
            }
        }

        public int GetNextSeriesNumber(string plotName, string myName)
        {
            return GetNextSeriesNumber(plotName, myName, 0);
        }

        /// <summary>
        /// Appends myName and returns its index as its series number, without checking for an
        /// earlier entry with the same name. Leading null slots count toward startIndex. Empty list
        /// with startIndex 2: two nulls are inserted, giving [null,null,A], and the call returns 2.
        /// A second call with startIndex 2 finds two leading nulls, inserts none, and returns 3.
        /// </summary>
        public int GetNextSeriesNumber(string plotName, string myName, int startIndex)
        {
            if (!_seriesNumbers.ContainsKey(plotName))
            {
                _seriesNumbers.Add(plotName, new List<string>());
            }

            List<string> list = _seriesNumbers[plotName];

            // count the nulls at the beginning of the list.
            int minIndex = 0;
            for (; minIndex < list.Count; minIndex++)
            {
                if (list[minIndex] != null)
                {
                    break;
                }
            }

            // either there are nulls in front, which needs to be compensated by reducing the
            // startindex by the same amount, or the list is completely empty and we need to
            // pad at the end.
            for (int i = startIndex - minIndex; i > 0; i--)
            {
                list.Insert(0, null);
            }
            
            list.Add(myName);
            return _seriesNumbers[plotName].Count() - 1;
        }

        /// <summary>
        /// -1 means no known number, so removal goes by name.
        /// </summary>
        public void RemoveSeriesNumber(string plotName, string seriesName)
        {
            RemoveSeriesNumber(plotName, seriesName, -1);
        }

        /// <summary>
        /// An unknown plot is a no-op. Both branches remove the entry instead of nulling it, so
        /// later series shift down by one: removing B from [A,B,C] changes C's number from 2 to 1.
        /// </summary>
        public void RemoveSeriesNumber(string plotName, string seriesName, int seriesNum)
        {
            List<string> list;
            if (_seriesNumbers.TryGetValue(plotName, out list))
            {
                // if the user specified a series number AND the name associated with that
                // series number matches the series stored in it's place, just remove
                // it and move on.
                if (seriesNum != -1 && seriesNum < list.Count && list[seriesNum] == seriesName)
                {
                    list.RemoveAt(seriesNum);
                }
                else
                {
                    // remove by first matching occurrance of the series name. the idea
                    // behind removing rather than making it null is that a series of desktop
                    // clients (react, angular, etc) may not respect the desire of the model
                    // to leave a 'gap' in the series number list.
                    list.Remove(seriesName);
                }
            }
        }

        /// <summary>
        /// Drops the plot's series list and both-axes count. The name counters are left as they
        /// are.
        /// </summary>
        public void RemovePlotInCounters(string plotName)
        {
            _seriesNumbers.Remove(plotName);
            _userBothAxes.Remove(plotName);
        }

        /// <summary>
        /// The both-axes counts are not cleared here.
        /// </summary>
        public void ResetSeriesAndPlotNameCounters()
        {
            _seriesNumbers.Clear();
            _seriesNameCounter = 0;
            _plotNameCounter = 0;
            _plotCounter = 1;
        }

        /// <summary>
        /// Records a series at an explicit number, padding with null slots as needed, and
        /// overwrites whatever the slot held. A list of length 1 with seriesNum 3 gives count 4,
        /// gains three nulls, and then slot 3 gets the name. -1 is ignored.
        /// </summary>
        public void UpdateNextSeriesCounterNum(string plotName, string seriesName, int seriesNum)
        {
            if (seriesNum == -1)
            {
                return;
            }

            int count = seriesNum + 1;
            List<string> list;
            if (_seriesNumbers.TryGetValue(plotName, out list))
            {
                if (list.Count <= count)
                {
                    list.AddRange(new string[count - list.Count]);
                }
                list[seriesNum] = seriesName;
            }
            else
            {
                list = new List<string>(new string[count]);
                list[seriesNum] = seriesName;
                _seriesNumbers.Add(plotName, list);
            }
        }

        /// <summary>
        /// Sets the count to zero even if the plot already had a count.
        /// </summary>
        public void InitializeNewPlotInCounters(string plotName)
        {
            _userBothAxes[plotName] = 0;
        }

        /// <summary>
        /// The styleset must be set, because GetStyleset is dereferenced. Sections from earlier
        /// loads stay in the map unless a section with the same ID replaces them.
        /// </summary>
        public void ExtractInfoFromStyleset()
        {
            // Do not clear the stylesetMap when we reload the Styleset.

            // if the xml did not load correctly, bail out.
            if (!GetStyleset().DidILoadCorrectly())
            {
                return;
            }

            XmlDocument xml = GetStylesetXML();
            XmlNamespaceManager xmlNamespaceManager = GetNamespaceManager();
            xmlNamespaceManager.AddNamespace("fdsch", "http://xml.belrevo.com/chart");


            // The FDSAppAttributes element supplies the chart defaults. When it is absent the
            // chart defaults stay as they were.
            XmlNode chart = xml.SelectSingleNode("/fdsch:FDSChart/fdsch:FDSAppAttributes", xmlNamespaceManager);
            if (chart != null)
            {
                SetChartDefaultStyleset(chart);
            }

            foreach (XmlElement plot in xml.SelectNodes("/fdsch:FDSChart/fdsch:FDSPlot", xmlNamespaceManager))
            {
                string plotId = plot.GetAttribute("ID");
                // The reserved ID "FC_PLOT" becomes the plot defaults. Every other plot is stored
                // as a named section for GetStyleSection.
                if (plotId.Equals("FC_PLOT"))
                {
                    SetPlotDefaultStyleset(plot);
                }
                else
                {
                    AddStyleSection(plotId, plot);
                }
            }

            foreach (XmlElement series in xml.SelectNodes("/fdsch:FDSChart/fdsch:FDSSeries", xmlNamespaceManager))
            {
                string seriesId = series.GetAttribute("ID");
                // The same split for series, with "FC_SERIES" as the reserved default ID.
                if (seriesId.Equals("FC_SERIES"))
                {
                    SetSeriesDefaultStyleset(series);
                }
                else
                {
                    AddStyleSection(seriesId, series);
                }
            }
        }

        /// <summary>
        /// Returns null for a name with no stored section.
        /// </summary>
        internal XmlNode GetStyleSection(string name)
        {
            XmlNode node;
            if (_stylesetMap.TryGetValue(name, out node))
            {
                return node;
            }
            return null;
        }

        internal XmlDocument GetStylesetXML()
        {
            return _styleset?.GetXml();
        }

        public ICS_Styleset GetStyleset()
        {
            return _styleset;
        }

        /// <summary>
        /// set must be non-null. The namespace manager is rebuilt over the new document's name
        /// table and the "fdsch" prefix is registered again.
        /// </summary>
        public void SetStyleset(ICS_Styleset set)
        {
            _styleset = set;
            _namespaceManager = new XmlNamespaceManager(_styleset.GetXml().NameTable);
            _namespaceManager.AddNamespace("fdsch", "http://xml.belrevo.com/chart");
        }

        /// <summary>
        /// Does nothing while no styleset is set. Otherwise the node and the chart default
        /// dictionary are passed to the styleset.
        /// </summary>
        public void SetChartDefaultStyleset(XmlNode node)
        {
            if (_styleset != null)
            {
                _styleset.SetChartDefault(node, _chartDefaultStyles);
            }
        }

        public IDictionary<string, string> GetChartDefaultStyles()
        {
            return _chartDefaultStyles;
        }

        public void SetPlotDefaultStyleset(XmlNode node)
        {
            if (_styleset != null)
            {
                _styleset.SetPlotDefault(node, _plotDefaultStyles);
            }
        }

        public IDictionary<string, string> GetPlotDefaultStyles()
        {
            return _plotDefaultStyles;
        }

        public void SetSeriesDefaultStyleset(XmlNode node)
        {
            if (_styleset != null)
            {
                _styleset.SetSeriesDefault(node, _seriesDefaultStyles);
            }
        }

        public IDictionary<string, string> GetSeriesDefaultStyles()
        {
            return _seriesDefaultStyles;
        }
        /// <summary>
        /// Returns the first index holding myName, or -1. An unknown plot also gets an empty list
        /// added as a side effect.
        /// </summary>
        public int GetMyStoredSeriesNumber(string plotName, string myName)
        {
            if (!_seriesNumbers.ContainsKey(plotName))
            {
                _seriesNumbers.Add(plotName, new List<string>());
            }

            List<string> list = _seriesNumbers[plotName];
            for (int i = 0; i < list.Count; ++i)
            {
                if (list[i] == myName)
                {
                    return i;
                }
            }
            return -1;
        }

        internal string GetNextDrawingSeriesName(string seriesName, DrawingTools tool)
        {
            return _toolNamer.GetNextSeriesName(tool, seriesName);
        }

        public void SetNaAdjustedIndexDate(string nai)
        {
            _naAdjustedIndexDate = nai;
        }
        public FrequencySetting GetSmallestFrequency()
        {
            return _smallestFrequency;
        }
        public void SetSmallestFrequency(FrequencySetting newFreq)
        {
            _smallestFrequency = newFreq;
        }
        /// <summary>
        /// Reads varFRQ through GetVariable, so an object-scoped varFRQ takes precedence over the
        /// global one.
        /// </summary>
        public FrequencySetting GetAutomaticFrequency()
        {
            return FrequencySetting.GetOrCreate(GetVariable("varFRQ"));
        }

        public void SetAutomaticFrequency(FrequencySetting frequency)
        {
            SetGlobalVariable("varFRQ", frequency.ResolvedId);
        }
        
        /// <summary>
        /// Empties the three default dictionaries and the section map. The styleset and the
        /// namespace manager are kept.
        /// </summary>
        public void ClearDefaultStylesets()
        {
            _plotDefaultStyles.Clear();
            _seriesDefaultStyles.Clear();
            _chartDefaultStyles.Clear();
            _stylesetMap.Clear();
        }

        /// <summary>
        /// Returns 0 for a plot with no count, because TryGetValue leaves the default value.
        /// </summary>
        public int UserBothAxesPresent(String plotName)
        {
           int userBothSeriesPresent;
            _userBothAxes.TryGetValue(plotName, out userBothSeriesPresent);
            return userBothSeriesPresent;
        }

        /// <summary>
        /// Only plots already registered, for example through InitializeNewPlotInCounters, are
        /// counted. Unknown names are ignored.
        /// </summary>
        public void AddedUserBothAxis(String plotName)
        {
            int current;
            if(_userBothAxes.TryGetValue(plotName, out current))
            {
                _userBothAxes[plotName] = current + 1;
            }
        }

        /// <summary>
        /// Never goes below zero, and unknown plots are ignored.
        /// </summary>
        public void RemovedUserBothAxis(String plotName)
        {
             int current;
            if (_userBothAxes.TryGetValue(plotName, out current) && current >= 1)
            {
                _userBothAxes[plotName] = current - 1;
            }           
        }

        /// <summary>
        /// Also runs from the constructor. Call it again to copy the controller's current split and
        /// spinoff settings into varSPL and varSPN.
        /// </summary>
        public void UpdateSettingsVariables()
        {
            // I'm calling the Translate..Value methods here to preserve the functionality
            // in set operations where if we get an unknown value we just do nothing.
            SetGlobalVariable("varSPL", ControllerStateWrapper.TranslateSplitAdjustmentOptionValue(_stateWrapper.SplitAdjustment));
            SetGlobalVariable("varSPN", ControllerStateWrapper.TranslateSpinoffValue(_stateWrapper.Spinoff));
        }
    }
}
