using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Windows;

using BelreVo.Platform.ApplicationInterface;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using static BelreVo.Platform.Application.ICS.General.Globals;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;
using BelreVo.Platform.Application.ICS.General.Utilities;

using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

using BelreVo.Platform.Application.ICS.IO;

using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Drawings;

using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;
using BelreVo.Platform.Application.ICS.Model.Logging;


using BelreVo.Platform.Application.ICS.Model.Property;

using BelreVo.Platform.Application.ICS.Model.Serialization;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers;

using ApplicationOptionsInfo = BelreVo.Platform.Application.ICS.General.ApplicationOptionsInfo;
using BritishCurrencyUnit = BelreVo.Platform.ApplicationInterface.BritishCurrencyUnit;
using UserFdsChartPropertyCategory = BelreVo.Platform.Application.ICS.Model.Property.UserFdsChartPropertyCategory;
using LoggingConstants = BelreVo.Platform.Application.ICS.Model.Logging.LoggingConstants;

namespace BelreVo.Platform.Application.ICS.Model
{
  /// <summary>
  /// Provides access to the ICS API
  /// </summary>
  public class ICS_Engine : ModelObject
  {
    #region Fields

    /// <summary>
    /// The control state
    /// </summary>
    private ICS_State m_pState;

    /// <summary>
    /// The charts Engine
    /// </summary>
    public readonly ChartDocumentsManager ChartsManager;

    /// <summary>
    /// The stylesets engine
    /// </summary>
    public readonly StylesetDocumentsManager StylesetsManager;

    /// <summary>
    /// The m_ chart state map
    /// </summary>
    private readonly Dictionary<ChartType, IChartStateSnapshot> m_ChartStateMap =
      new Dictionary<ChartType, IChartStateSnapshot>();

    /// <summary>
    /// The m_b initial GUI constructed
    /// </summary>
    private bool m_bInitialGuiConstructed;

    /// <summary>
    /// The m_drawing tools interface
    /// </summary>
    private IDrawingTools m_DrawingToolsInterface;
    private PluginDispatcher m_PluginDispatcher;
    private bool _IsBatchMode;

    /// <summary>
    /// The name of the <b>ActiveStylesetPath</b> property.
    /// </summary>
    public const String ActiveStylesetPathPropertyName = "ActiveStylesetPath";

    /// <summary>
    /// The styleset path for the active style sheet
    /// </summary>
    private readonly TransformedProperty<StylesetDocument, FilePathInfo> _activeStylesetPath;

    /// <summary>
    /// The current chart
    /// </summary>
    private readonly ObservableProperty<ICS_Chart> _CurrentChart;

    /// <summary>
    /// The property library.
    /// </summary>
    private readonly ObservableProperty<PropertyLibrary> _propLibrary;

    /// <summary>
    /// The enabled periods.
    /// </summary>
    private readonly ObservableCollectionProperty<Period> _enabledPeriods;

    /// <summary>
    /// Observable value for the chart toolbar visibility.
    /// </summary>
    private readonly ObservableProperty<bool> _isTopToolbarVisible;

    /// <summary>
    /// The home exchange value.
    /// </summary>
    private string _homeExchange = string.Empty;

    /// <summary>
    /// Backing field for the typeahead level.
    /// </summary>
    private bool _isTypeAheadPrimaryOnly;

    private TimeZoneInfo _timeZone;

    #endregion

    #region Constructors

    /// <summary>
    /// Initializes a new instance of the <see cref="ICS_Engine"/> class.
    /// </summary>
    /// <param name="services"></param>
    /// <param name="isBatchMode"></param>
    /// <exception cref="ArgumentNullException">
    /// if <paramref name="services"/> is <c>null</c>.
    /// </exception>
    public ICS_Engine(IServiceProvider services, bool isBatchMode)
    {
      // Every collaborator is resolved from this provider, so a missing one throws here before any
      // chart state has been built.
      if (services == null) throw new ArgumentNullException("services");
      Services = services;

      IChartWrapper chartWrapper = services.GetServiceOrThrow<IChartWrapper>();
      var pluginDispatcher = services.GetServiceOrThrow<PluginDispatcher>();
      var labelService = services.GetServiceOrThrow<ILabelService>();
      var hostSettings = services.GetServiceOrThrow<IHostSettingsService>();

      // The state must exist before the property library and categories are built, because each of
      // them is handed this same state instance.
      m_pState = new ICS_State(Services);
      ChartsManager = Services.GetServiceOrThrow<ChartDocumentsManager>();
      ChartsManager.ActiveDocumentChanged += OnChartDocumentManagerActiveDocumentChanged;
      ChartsManager.UpdateDocument += UpdateChartDocument;

      StylesetsManager = Services.GetServiceOrThrow<StylesetDocumentsManager>();
      StylesetsManager.ActiveDocumentChanged +=
        delegate(Object sender, ValueChangedEventArgs<StylesetDocument> args)
        {
          // The first styleset, or one replacing a document with no GUI file path, only
          // initializes the styleset. Any later switch goes through LoadStyleset, which rebuilds
          // the chart styling and reapplies the template and drawing tools.
          if (args.OldValue == null || args.OldValue.DocumentInfo.GuiFilePathInfo == FilePathInfo.Empty)
          {
            InitStyleSet(args.NewValue.StylesetMemoryStream);
          }
          else
          {
            LoadStyleset(args.NewValue.StylesetMemoryStream);
          }
        };

      _activeStylesetPath =
        TransformProperty<StylesetDocument, FilePathInfo>(
          ActiveStylesetPathPropertyName,
          StylesetsManager,
          "ActiveStylesetDocument",
          document => document.DocumentInfo.GuiFilePathInfo );

      // The library is created before the categories are attached. SetPropertyLibrary takes a
      // delegate, so the state reads the library lazily through the PropertyLibrary property once
      // _propLibrary holds it.
      var properties = new PropertyLibrary( services, m_pState );
      _CurrentChart = CreateProperty<ICS_Chart>(CurrentChartPropertyName);

      _enabledPeriods = CreateCollection<Period>("EnabledPeriods", StateWrapper.EnabledPeriods);
      _propLibrary = CreateProperty( PropertyLibraryPropertyName, properties );
      _isTopToolbarVisible = CreateProperty("ICS$SHOW_TOP_TOOLBAR", StateWrapper.IsTopToolbarVisible);

      m_PluginDispatcher = pluginDispatcher;

      m_pState.SetPropertyLibrary( () => PropertyLibrary );
      // Both label fetches block on .Result, so construction waits until the labels are available,
      // and a failed fetch surfaces here as an aggregated exception.
      var belrevoPropertyCategory = new BelrevoFdsChartPropertyCategory(m_pState, labelService.FetchBelreVoLabelsAsync().Result);
      var fdsChartPropertyCategory = new SeriesFdsChartPropertyCategory(m_pState);
      var templateFdsChartPropertyCategory = new TemplateFdsChartPropertyCategory(m_pState);
      var userFdsChartPropertyCategory = new UserFdsChartPropertyCategory(m_pState, labelService.FetchUserLabelsAsync().Result);

      // The chart wrapper has to be on the state before CreateChartObject runs below, since the
      // factory builds the chart from this state.
      m_pState.SetChart(chartWrapper);

      properties.SetPropertyCategories(
        belrevoPropertyCategory,
        fdsChartPropertyCategory,
        userFdsChartPropertyCategory,
        templateFdsChartPropertyCategory);

      // A blank price chart is created at construction, so every later member can call
      // GetIcsChart() without a null check. This holds only while construction succeeds.
      CreateChartObject(DocumentInfo.Empty, ChartType.PRICE);

      m_pState.SetStyleset(new ICS_Styleset(m_pState, "CHANGEME APP NAME"));
      // These setters forward to the current chart, so they must run after CreateChartObject has
      // created one.
      HomeExchange = hostSettings.HomeExchange;
      BritishCurrencySetting = hostSettings.BritishCurrencyUnit;
      // The batch flag is stored after the host settings are applied. It is only read later, when
      // documents are loaded.
      _IsBatchMode = isBatchMode;
      TimeZone = hostSettings.TimeZone;
    }

    #endregion

    #region Properties

    /// <summary>
    /// The name of the <b>CurrentChart</b> property.
    /// </summary>
    public static readonly String CurrentChartPropertyName = "CurrentChart";

    /// <summary>
    /// The name of the <b>PropertyLibrary</b> property.
    /// </summary>
    public static readonly String PropertyLibraryPropertyName = "PropertyLibrary";

    /// <summary>
    /// Gets ActiveStylesetPath.
    /// </summary>
    public FilePathInfo ActiveStylesetPath
    {
      get { return _activeStylesetPath.Value; }
    }

    /// <summary>
    /// Gets CurrentChart.
    /// </summary>
    public ICS_Chart CurrentChart
    {
      get { return _CurrentChart.Value; }
    }

    /// <summary>
    /// Gets PropertyLibrary.
    /// </summary>
    public PropertyLibrary PropertyLibrary
    {
      get { return _propLibrary.Value; }
    }

    /// <summary>
    /// Resets global variables and counters
    /// </summary>
    private void ResetVarsOnBlankChartCreation()
    {
      // These four values are the defaults a blank chart starts from. They are reset only on
      // blank-chart creation, not on template load.
      m_pState.SetGlobalVariable("varREL_CALC_RADIO", "NORMAL");
      m_pState.SetGlobalVariable("varINDEX_VALUE", "100");
      m_pState.SetGlobalVariable("varINDEX_VALUE_RADIO", "VALUE");
      m_pState.SetGlobalVariable("varINDEX_DATE_RADIO", "START");
      m_pState.ResetSeriesAndPlotNameCounters();
      ResetOnChartChange();
    }

    private void ResetOnChartChange()
    {
      // The dates are read before any change, so a Default start or end can be replaced below with
      // the range from "0/0/-1" to "NOW".
      ContextRelativeDate tmp = m_pState.StartDate;
      ContextRelativeDate tmp2 = m_pState.EndDate;

      //Set the global currency again, because set in CreateChartObject
      string ccy = m_pState.GetVariable("varCCY");
      // The chart was just recreated, so the global currency and time zone held by the engine are
      // pushed onto it again.
      m_pState.GetIcsChart().SetCurrency(new CurrencyInfo(ccy));
      m_pState.GetIcsChart().TimeZone = TimeZone;
      if ((ContextRelativeDate.Default.Equals(tmp)) || (ContextRelativeDate.Default.Equals(tmp2)))
      {
        m_pState.GetIcsChart().SetStartDate(new ContextRelativeDate("0/0/-1"));
        m_pState.GetIcsChart().SetEndDate(new ContextRelativeDate("NOW"));
      }
    }

    private void SetLastChartState(IChartStateSnapshot state)
    {
      // Every price-chart-backed type shares a single snapshot slot under PriceChart, so switching
      // between those types restores the same state.
      var chartTypeConversion = m_pState.GetIcsChart().GetChartType();
      if (chartTypeConversion.IsPriceChartBacked())
      {
        chartTypeConversion = ChartType.PRICE;
      }
      m_ChartStateMap[chartTypeConversion] = state;
    }

    private IChartStateSnapshot GetLastChartState(ChartType chartType)
    {
      if (chartType.IsPriceChartBacked())
      {
        chartType = ChartType.PRICE;
      }
      IChartStateSnapshot state;
      // This returns null when no snapshot has been stored yet for the type, for example on the
      // first load of a type.
      m_ChartStateMap.TryGetValue(chartType, out state);
      return state;
    }

    /// <summary>
    /// Creates the chart object.
    /// </summary>
    /// <param name="docInfo"></param>
    /// <param name="type">Type of the document.</param>
    private void CreateChartObject(DocumentInfo docInfo, ChartType type)
    {
      bool chartTypeChanged = true;
      var oldType = ChartType.UNKNOWN;

      if (m_pState.GetIcsChart() != null)
      {
        oldType = m_pState.GetIcsChart().GetChartType();
        // The type is normalized before the comparison, so moving between price-chart-backed types
        // does not count as a type change.
        if (type.IsPriceChartBacked())
        {
          type = ChartType.PRICE;
        }
        if (type == oldType)
        {
          chartTypeChanged = false;
        }

        //set this even though GetIcsChart would return false the first time
        if (!m_bInitialGuiConstructed)
        {
          m_bInitialGuiConstructed = true;
          oldType = ChartType.UNKNOWN;

          chartTypeChanged = true;
        }
        // The old chart is cleared and unhooked before it is replaced, so it stops forwarding
        // property changes to this engine.
        m_pState.GetIcsChart().ClearChart();

        m_pState.GetIcsChart().PropertyChanged -= OnChartPropertyChanged;
      }

      //Price Types, Custom Info Type
      if (type.IsPriceChartBacked() || type== ChartType.SPREAD || type == ChartType.YIELD_CURVE)
      {
        m_pState.SetIcsChart(ICS_Factories.CreateChartObject(m_pState, docInfo, type, m_PluginDispatcher));
        _CurrentChart.Value = m_pState.GetIcsChart();
      }
      else
      {
        m_pState.SetIcsChart(ICS_Factories.CreateChartObject(m_pState, docInfo, ChartType.PRICE, m_PluginDispatcher));
        _CurrentChart.Value = m_pState.GetIcsChart();
        var warningMessage = string.Format("Attempted to create a chart of invalid type: '{0}' Creating a price chart instead", type);
        AtlasLogger.Warn(warningMessage);
      }

      // Connect up the events.
      m_pState.GetIcsChart().PropertyChanged += OnChartPropertyChanged;

      // The drawing tools reference is re-read after each recreation. A handle taken before this
      // call points at the old chart's manager.
      m_DrawingToolsInterface = m_pState.GetIcsChart().GetDrawingToolsManager();

      if (chartTypeChanged)
      {
        // Only clear out the variable for ALL if it changes
        m_pState.GetIcsChart().ClearIdVariables();
      }
    }

    /// <summary>
    /// Occurs when at least one app setting has changed.
    /// </summary>
    public event EventHandler AppSettingsUpdated;

    /// <summary>
    /// Raises the <see cref="AppSettingsUpdated"/> event.
    /// </summary>
    private void RaiseAppSettingsUpdated()
    {
      EventHandler handler = AppSettingsUpdated;
      if (handler == null)
        return;

      handler(this, EventArgs.Empty);
    }

    /// <summary>
    /// Gets the wrapper for accessing various customization settings.
    /// </summary>
    public ControllerStateWrapper StateWrapper
    {
      get
      {
        return m_pState.Wrapper;
      }
    }

    internal ICS_State State
    {
      get { return m_pState; }
    }

    /// <summary>
    /// Gets or sets a value indicating whether TopToobar is visible or not.
    /// </summary>
    public bool IsTopToolbarVisible
    {
      get
      {
        return _isTopToolbarVisible.Value;
      }
      set
      {
        StateWrapper.IsTopToolbarVisible = value;
        _isTopToolbarVisible.Value = value;
      }
    }

    #endregion
    
    #region Methods: Public

    private IServiceProvider Services { get; set; }

    /// <summary>
    /// Changes the plot gaps.
    /// </summary>
    /// <param name="showGap">if set to <c>true</c> [show gap].</param>
    public void ChangePlotGaps(bool showGap)
    {
      m_pState.GetIcsChart().ChangePlotGaps(showGap, true);
    }

    /// <summary>
    /// Sets the drawing tools snap mode.
    /// </summary>
    /// <param name="snap">if set to <c>true</c> [snap].</param>
    public void SetDrawingToolsSnapMode(bool snap)
    {
      // The snap argument is not passed on, so the call is made the same way whatever value is
      // given.
      m_pState.GetIcsChart().SetDrawingToolsSnapMode();
    }

    /// <summary>
    /// Loads the style set.
    /// </summary>
    /// <param name="xml_in">The XML_in Stream property</param>
    public void LoadStyleset(System.IO.MemoryStream xml_in)
    {
      // The features collection is filled by the template and drawing-tools serializers and then
      // reused when they are loaded back. Both must use the same instance.
      ChartingFeatureCollection features = ChartingFeatureCollection.Empty;
      //Save out the Template and DrawingTools
      string templateXML = m_pState.GetIcsChart().GetTemplate(false, features);
      string drawingTools = GetDrawingToolsInterface().GetDrawingToolsString(features);
      // When the styleset XML is rejected, the chart keeps its current styling and only the
      // refresh event is raised.
      if (m_pState.GetStyleset().SetStylesetXML(xml_in))
      {
        m_pState.GetIcsChart().ClearStyles();
        m_pState.ExtractInfoFromStyleset();
        m_pState.GetIcsChart().StylizeMe(true);
        // reload the template and drawing tools on top of the new stylistic changes. Pass in current features list.
        DocumentInfo docInfo = CurrentChart.ChartDocumentInfo;
        LoadTemplate(docInfo, templateXML, features);
        GetDrawingToolsInterface().AddDrawingTools(drawingTools, features);
        m_pState.GetStyleset().DoCrosshairStyling();
      }
      m_pState.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
    }

    /// <summary>
    /// Inits the style set.
    /// </summary>
    /// <param name="xml">The XML Stream property.</param>
    public void InitStyleSet(System.IO.MemoryStream xml)
    {
      m_pState.GetStyleset().InitStyleset(xml);
    }

    private void DoAppSettingsUpdated()
    {
      // On a price chart the benchmark is flagged for recomputation before listeners are told that
      // the settings changed.
      if (m_pState.GetIcsChart() is ICS_PriceChart priceChartProcessObject)
      {
        priceChartProcessObject.PcmProcessor.NeedBenchmarkUpdate = true;
      }
      RaiseAppSettingsUpdated();
    }

    /// <summary>
    /// Applies the crosshairs style.
    /// </summary>
    public void ApplyCrosshairsStyle()
    {
      m_pState.GetStyleset().DoCrosshairStyling();
      foreach (var plot in CurrentChart.Plots)
      {
        plot.AxisCrosshairLabelsEnabled = m_pState.Wrapper.ShowOnAxisCrosshairLabels;
      }
    }

    public void ReApplyZoomType()
    {
      // The zoom mode is switched only when some zoom is already active, so a chart with no zoom
      // stays that way.
      if (CurrentChart.ZoomPlotEnabled || GetDrawingToolsInterface().IsDrawingToolActive(DrawingTools.Zoom))
      {
        if (m_pState.Wrapper.ZoomType == ZoomType.ZoomPlot)
        {
          GetDrawingToolsInterface().DeactivateDrawingTool(DrawingTools.Zoom);
          CurrentChart.EnableZoomPlot();
        }
        else
        {
          CurrentChart.DisableZoomPlot();
          GetDrawingToolsInterface().ActivateDrawingTool(DrawingTools.Zoom);
        }
      }
    }

    /// <summary>
    /// Applies the application settings.
    /// </summary>
    /// <param name="changedData">The changed data.</param>
    public void ApplyApplicationSettings(ApplicationOptionsInfo changedData)
    {
      m_pState.GetStyleset().DoCrosshairStyling();
      m_pState.GetStyleset().UpdateCrosshairsTooltip();
      m_pState.UpdateSettingsVariables();

      // The TTL is given in seconds, so a DataCacheTtl of 300 becomes a five-minute maximum cache
      // life.
      if (changedData.CacheTTLChanged)
      {
        m_pState.DataFetcher.SetCacheMaxLife(TimeSpan.FromSeconds(changedData.DataCacheTtl));
      }

      if (changedData.CacheModeChanged)
      {
        m_pState.DataFetcher.SetCacheMode(changedData.DataCacheMode);
      }

      // Listeners are notified after the cache settings change but before any refetch, so a
      // refetch already sees the new settings.
      DoAppSettingsUpdated();

      if (changedData.RequiresChartRefetch)
      {
        UpdateChart(true, true);
      }

      if (changedData.IndicatorsChanged)
      {
        m_pState.GetIcsChart().DoIndicatorsChange();
      }

      m_pState.DataFetcher.SetDefaultUpdateToFS(changedData.DefaultUpdateToFullSubscription);

      ChangePlotGaps(changedData.ShowPlotGaps);
      SetDrawingToolsSnapMode(changedData.SnapDrawingToolsToSeries);
    }

    /// <summary>
    /// Gets or sets the enabled periods for the user to specify in the GUI.
    /// </summary>
    public IEnumerable<Period> EnabledPeriods
    {
      get { return _enabledPeriods.Value; }

      set
      {
        // The observable copy is updated first and the persisted wrapper value second, mirroring
        // IsTopToolbarVisible.
        _enabledPeriods.Reset(value);
        StateWrapper.EnabledPeriods = value;
      }
    }

    /// <summary>
    /// Loads the template.
    /// </summary>
    /// <param name="docInfo"></param>
    /// <param name="templateXML">The template XML.</param>
    /// <param name="chartingFeatureCollection"></param>
    public void LoadTemplate(DocumentInfo docInfo, string templateXML, ChartingFeatureCollection chartingFeatureCollection)
    {
      LoadTemplate(docInfo, templateXML, chartingFeatureCollection, false);
    }

    /// <summary>
    /// Loads the template.
    /// </summary>
    /// <param name="docInfo">The Document Info</param>
    /// <param name="xml_in">The template XML.</param>
    /// <param name="chartingFeatureCollection"></param>
    /// <param name="isPrototypeDocument"></param>
    /// <exception cref="FormatException">
    /// <para>The template version of <paramref name="xml_in"/> is not supported.</para>
    /// </exception>
    public void LoadTemplate(DocumentInfo docInfo, string xml_in, ChartingFeatureCollection chartingFeatureCollection, bool isPrototypeDocument)
    {
      Contract.Requires(chartingFeatureCollection != null);
      ChartType chartType;
      VersionInfo templateVersion;
      // We can't use TemplateXMLReader to get the info because it uses the chart
      TemplatizerUtils.GetPreloadTemplateData(xml_in, out chartType, out templateVersion);

      // Templates with major version 7 or higher are rejected before the current chart is touched,
      // so a failed load leaves it intact.
      if (templateVersion.Major > 6) throw new FormatException("Incompatible template version");

      // The outgoing chart's snapshot is stored under its own type before the new chart replaces
      // it. A template of the same type then gets back the state it just left.
      SetLastChartState(m_pState.GetIcsChart().GetChartStateSnapshot());

      CreateChartObject(docInfo, chartType);

      try
      {
        // EndLoadTemplate runs even when loading throws, so the chart never stays in
        // template-loading mode.
        m_pState.GetIcsChart().BeginLoadTemplate();
        m_pState.GetIcsChart().LoadTemplate(xml_in, GetLastChartState(chartType), chartingFeatureCollection,
          isPrototypeDocument);
      }
      finally
      {
        m_pState.GetIcsChart().EndLoadTemplate();
      }

      // Features are applied after the template, since the template load rebuilds the chart
      // content they act on.
      AlternatingBackgroundFeature.PopulateChartWithFeature(chartingFeatureCollection, m_pState.GetIcsChart());

      ZoomPlotChartingFeature.ZoomPlotChartingFeatureDeserializationHelper(chartingFeatureCollection, m_pState.GetIcsChart());

      UserHasHiddenSeriesFeature.PopulateChartWithFeature(chartingFeatureCollection, m_pState.GetIcsChart());

      // This runs last so the currency, time zone and default dates override whatever the template
      // set.
      ResetOnChartChange();
    }

    public void CreateNewChart(DocumentInfo docInfo, ChartType chartType)
    {
      SetLastChartState(m_pState.GetIcsChart().GetChartStateSnapshot());
      CreateChartObject(docInfo, chartType);
      ResetVarsOnBlankChartCreation();
      m_pState.GetIcsChart().InitializeNewChart();
    }

    /// <summary>
    /// Gets the drawing tools interface.
    /// </summary>
    /// <returns></returns>
    public IDrawingTools GetDrawingToolsInterface()
    {
      return m_DrawingToolsInterface;
    }

    #endregion

    #region Methods: Helper
    private void LoadChartDocument(ChartDocument chartDocument, DocumentOperation operation)
    {
      if (chartDocument == null)
      {
        return;
      }
      // A new document, or one without a GUI file path, is handled as a fresh chart. If it also
      // has a template, that template is used as a prototype.
      if (operation == DocumentOperation.New || FilePathInfo.IsPathEmpty(chartDocument.DocumentInfo.GuiFilePathInfo))
      {
        if (string.IsNullOrEmpty(chartDocument.Template))
        {
          CreateNewChart(chartDocument.DocumentInfo, chartDocument.ChartType);
        }
        else
        {
          CreateNewChartWithTemplate(chartDocument.DocumentInfo, chartDocument.Template, chartDocument.FeatureCollection,
            chartDocument.IsPrototypeDocument);
        }
      }
      else
      {
        // Load template
        LoadTemplate(chartDocument.DocumentInfo, chartDocument.Template, chartDocument.FeatureCollection,
          chartDocument.IsPrototypeDocument);
      }

      LogNewChartType(chartDocument);

      // Drawing tools are added only after the chart exists, and only for chart types whose
      // behavior supports them.
      if (CurrentChart.ChartTypeBehavior.SupportsDrawingTools)
      {
        // Set Drawing Tools
        GetDrawingToolsInterface().AddDrawingTools(chartDocument.DrawingTools, chartDocument.FeatureCollection);
      }
    }

    private void LogNewChartType(ChartDocument chartDocument)
    {
      Contract.Requires(chartDocument != null);
      // No log entry is written for an Unknown document type or an empty behavior key.
      if (chartDocument.ChartType != ChartType.UNKNOWN && CurrentChart != null &&
        CurrentChart.ChartTypeBehaviorKey != string.Empty)
      {
        if (
          !LoggingConstants.ChartTypeBehaviorToChartTypeDictionary.TryGetValue(CurrentChart.ChartTypeBehaviorKey,
            out var behaviorChart))
        {
          // A behavior key with no mapping is logged under its raw key.
          behaviorChart = CurrentChart.ChartTypeBehaviorKey;   
        }
        var chartLog = new ChartTypeLogItem
        {
          ChartType = CurrentChart.GetChartType(), BehaviorChartType = behaviorChart
        };
        LogUsageUtilities.LogAsJsonValue(
          LoggingConstants.CreateOrLoadChart, "Info", chartLog);
      }
    }

    private void UpdateChartDocument(object sender, UpdateDocumentEventArgs<ChartDocument> args)
    {
      var chartDocument = args.Document;
      if (chartDocument == null)
      {
        // A null document is an error, while ChartDocument.Empty is a silent no-op.
        throw new ArgumentNullException("chartDocument in args");
      }
      if(chartDocument == ChartDocument.Empty) { return; }
      ChartingFeatureCollection featureCollection = ChartingFeatureCollection.Empty;
      // The template and drawing tools share a single features collection, so the stored document
      // can be reloaded consistently by LoadChartDocument.
      chartDocument.Template = CurrentChart.GetTemplate(false, featureCollection);
      chartDocument.DrawingTools = GetDrawingToolsInterface().GetDrawingToolsString(featureCollection);
      chartDocument.FeatureCollection = featureCollection;
      chartDocument.ChartType = CurrentChart.GetChartType();
    }

    private void OnChartDocumentManagerActiveDocumentChanged(object sender,
      ActiveChartDocumentChangedEventArgs e)
    {
      // if new is empty then no op
      if (e.NewValue == null) {return;}
      switch (e.DocumentOperation)
      {
        case DocumentOperation.New:
        case DocumentOperation.Open:
          LoadChartDocument(e.NewValue, e.DocumentOperation);
          if (!_IsBatchMode)
          {
            UsageLogging.LogChartLoad(m_pState.GetIcsChart());
          }
          break;
        case DocumentOperation.Save:
          // let the GUI rebuild
          m_pState.GetIcsChart().ChartDocumentInfo = e.NewValue.DocumentInfo;
          break;
        default:
          // Any operation other than New, Open or Save throws.
          throw new NotImplementedException(e.DocumentOperation.ToString());
      }
    }

    #endregion

    #region Methods: Internal

    public BritishCurrencyUnit BritishCurrencySetting
    {
      set
      {
        m_pState.BritishCurrencySetting = value;
        // The state is updated before the chart is notified, so the chart's handler reads the new
        // unit.
        m_pState.GetIcsChart().OnBritishCurrencyChange();
      }
    }

    private void OnChartPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
      OnPropertyChanged(e.PropertyName);
    }

    public string HomeExchange
    {
      get { return _homeExchange; }
      set
      {
        // Null is rejected because the value is also pushed to the chart. An empty string is
        // allowed and is the initial value.
        if (value == null)
        {
          throw new ArgumentNullException("value");
        }
        _homeExchange = value;
        m_pState.GetIcsChart().HomeExchange = value;
      }
    }

    public bool IsTypeAheadPrimaryOnly
    {
      get { return _isTypeAheadPrimaryOnly; }
      set
      {
        _isTypeAheadPrimaryOnly = value;
        m_pState.GetIcsChart().IsTypeAheadPrimaryOnly = value;
      }
    }

    public TimeZoneInfo TimeZone
    {
      get
      {
        return _timeZone;
      }

      set
      {
        _timeZone = value;
        m_pState.GetIcsChart().TimeZone = value;
      }
    }

    /// <summary>
    /// Sets the variable.
    /// </summary>
    /// <param name="var">The var.</param>
    /// <param name="val">The val.</param>
    public void SetVariable(String var, String val)
    {
      m_pState.SetGlobalVariable(var, val);
    }

    /// <summary>
    /// Updates the chart.
    /// </summary>
    /// <param name="updateHeaders">if set to <c>true</c> [update headers].</param>
    /// <param name="forceRefresh">if set to <c>true</c> [force refresh].</param>
    public void UpdateChart(bool updateHeaders, bool forceRefresh)
    {
      m_pState.GetIcsChart().Update(null, updateHeaders, forceRefresh);
    }

    /// <summary>
    /// Unlike LoadTemplate, this overload treats the template as a prototype by default.
    /// </summary>
    public void CreateNewChartWithTemplate(DocumentInfo docInfo, string templateXML, ChartingFeatureCollection featureCollection, bool isPrototypeDocument=true)
    {
    
      LoadTemplate(docInfo, templateXML, featureCollection, isPrototypeDocument);
    }

    /// <summary>
    /// Gets the data fetcher.
    /// </summary>
    /// <returns></returns>
    public DataFetcher GetDataFetcher()
    {
      return m_pState.DataFetcher;
    }

    public void Dispose()
    {
      // Only the chart's event subscriptions are released here. The handlers on the document
      // managers stay attached.
      if(m_pState.GetIcsChart()!=null)
        m_pState.GetIcsChart().DisconnectEvents();
    }
    #endregion
  }
}
