/*
 * Lets a dialog edit a ChartBehavior: the constructor copies each of its settings into an
 * observable field or a checkable list, the bound view edits them through the public properties,
 * and CreateModelObject builds a new ChartBehavior from the current values. Most settings pass
 * straight through an ObservableProperty. The two enum sets become lists of Checkable items, one
 * per enum value. The three identifier lists are shown as space-separated strings. The edited
 * values reach a new behavior only when CreateModelObject is called after the constructor; the
 * behavior passed in is not written back.
 */
using System;
using System.Collections.Generic;
using System.Text;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Application;
using BelreVo.Platform.Application.ICS.Core;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Application.Dialogs;

namespace BelreVo.Platform.Application.ICS.Application.ChartTypeOptions
{
    public class GenericChartTypeOptionsViewModel : BaseDialogViewModel
    {
      #region Members

      /// <summary>
      /// Every ObservableProperty field is assigned once in the constructor by CreateProperty,
      /// seeded from the matching ChartBehavior member, and read back through Value by the public
      /// properties and CreateModelObject.
      /// </summary>
      private readonly ObservableProperty<bool> _canAddPlots;
      private readonly ObservableProperty<bool> _canChangeCurrency;
      private readonly ObservableProperty<bool> _canAddSeries;
      private readonly ObservableProperty<bool> _canToggleGraphAllMode;
      private readonly ObservableProperty<bool> _canChangeEndOfLineLabels;
      private readonly ObservableProperty<bool> _canChangeComparisonTickers;
      private readonly ObservableProperty<bool> _canAddValuationLines;
      private readonly ObservableProperty<bool> _disableExcelConnect;
      private readonly ObservableProperty<bool> _supportsDrawingTools;
      private readonly ObservableProperty<TopPanelPlugins> _topPanelPlugin;
      private readonly ObservableProperty<bool> _canToggleShowSeriesValues;
      private readonly ObservableProperty<bool> _supportsMultiDimensionalComps;
      /// <summary>
      /// The identifier lists are kept as string sequences; the space-joined text the view binds to
      /// is rebuilt on every read of the string properties.
      /// </summary>
      private readonly ObservableProperty<IEnumerable<string>> _idTypes;
      private readonly ObservableProperty<IEnumerable<string>> _includedIdTypes;
      private readonly ObservableProperty<IEnumerable<string>> _excludedIdTypes;
      /// <summary>
      /// The option lists are static and built once from the enum, so every instance returns the
      /// same sequence for its combo boxes.
      /// </summary>
      private static readonly IEnumerable<TopPanelPlugins> _topPanelPluginOptions = typeof(TopPanelPlugins).EnumAsEnumerable<TopPanelPlugins>();
      /// <summary>
      /// The check state of each entry lives on its Checkable item, not in an ObservableProperty,
      /// so CreateModelObject must read IsChecked from these same instances.
      /// </summary>
      private readonly List<Checkable<EndOfLineLabelsType>> _endOfLineLabelTypes;
      private readonly List<Checkable<DrawingTools>> _drawingToolTypes;
      private readonly ObservableProperty<bool> _supportsFdsStats;
      private readonly ObservableProperty<string> _emptyPlotMessage;
      private readonly ObservableProperty<FrequencyType> _supportedFrequency;
      private static readonly IEnumerable<FrequencyType> _frequencyTypeOptions = typeof(FrequencyType).EnumAsEnumerable<FrequencyType>();
      private static readonly IEnumerable<SizePlotType> _sizePlotTypeOptions = typeof(SizePlotType).EnumAsEnumerable<SizePlotType>(); 
      private readonly ObservableProperty<SizePlotType> _sizePlotType;
      private readonly ObservableProperty<bool> _canChangeCalendar;
      private readonly ObservableProperty<bool> _canResampleEconSeries;
      private readonly ObservableProperty<bool> _canChangeChartFrequency;

      #endregion

      #region Properties

      public IEnumerable<TopPanelPlugins> TopPanelPluginOptions
      {
        // Returns the shared static sequence; it is the full set of values, not only those this
        // behavior uses.
        get { return _topPanelPluginOptions; }
      }

      public IEnumerable<FrequencyType> FrequencyTypeOptions
      {
        get { return _frequencyTypeOptions; }
      }

      public IEnumerable<SizePlotType> SizePlotTypeOptions
      {
        get { return _sizePlotTypeOptions; }
      }

      public IEnumerable<Checkable<EndOfLineLabelsType>> EndOfLineLabelTypes
      {
        get { return _endOfLineLabelTypes; }
      }

      public IEnumerable<Checkable<DrawingTools>> DrawingToolTypes
      {
        get { return _drawingToolTypes; }
      }  

      /// <summary>
      /// Shows the identifier list as one string so the view can edit it as text.
      /// </summary>
      public string IdTypes
      {
        get
        {
          // Each entry is followed by one space, so the result ends with a space: ["A", "B"] gives
          // "A B ", and an empty list gives "".
          var types = new StringBuilder();
          foreach (var idType in _idTypes.Value)
          {
            types.Append(idType);
            types.Append(" ");
          }
          return types.ToString();
        }
        set
        {
          // Split(' ') keeps empty entries, so "A B " stores ["A", "B", ""] and two spaces in a
          // row store an empty string between them; a null value throws before anything is stored.
          _idTypes.Value = value.Split(' ');
        }
      }

      /// <summary>
      /// Same join and split rules as IdTypes, applied to the included type-ahead identifier list.
      /// </summary>
      public string IncludedIdTypes
      {
        get
        {
          var types = new StringBuilder();
          foreach (var idType in _includedIdTypes.Value)
          {
            types.Append(idType);
            types.Append(" ");
          }
          return types.ToString();
        }
        set
        {
          _includedIdTypes.Value = value.Split(' ');
        }
      }

      /// <summary>
      /// Same join and split rules as IdTypes, applied to the excluded type-ahead identifier list.
      /// </summary>
      public string ExcludedIdTypes
      {
        get
        {
          var types = new StringBuilder();
          foreach (var idType in _excludedIdTypes.Value)
          {
            types.Append(idType);
            types.Append(" ");
          }
          return types.ToString();
        }
        set
        {
          _excludedIdTypes.Value = value.Split(' ');
        }
      }

      /// <summary>
      /// This and the properties below only wrap their field's Value, so the view and
      /// CreateModelObject read the same stored value.
      /// </summary>
      public bool CanToggleShowSeriesValues
      {
        get { return _canToggleShowSeriesValues.Value; }
        set
        {
          _canToggleShowSeriesValues.Value = value;
        }
      }

      public bool SupportsDrawingTools
      {
        get { return _supportsDrawingTools.Value; }
        set { _supportsDrawingTools.Value = value; }
      }

      public TopPanelPlugins TopPanelPlugin
      {
        get { return _topPanelPlugin.Value; }
        set { _topPanelPlugin.Value = value; }
      }

      public bool CanAddValuationLines
      {
        get { return _canAddValuationLines.Value; }
        set { _canAddValuationLines.Value = value; }
      }      

      public bool SupportsMultiDimensionalComps
      {
        get { return _supportsMultiDimensionalComps.Value; }
        set { _supportsMultiDimensionalComps.Value = value; }
      }

      public bool CanAddPlots
      {
        get { return _canAddPlots.Value; }
        set { _canAddPlots.Value = value; }
      }

      public bool CanChangeCurrency
      {
        get { return _canChangeCurrency.Value; }
        set { _canChangeCurrency.Value = value; }
      }

      public bool CanAddSeries
      {
        get { return _canAddSeries.Value; }
        set { _canAddSeries.Value = value; }
      }

      public bool CanToggleGraphAllMode
      {
        get { return _canToggleGraphAllMode.Value; }
        set { _canToggleGraphAllMode.Value = value; }
      }

      public bool CanChangeEndOfLineLabels
      { 
        get { return _canChangeEndOfLineLabels.Value; }
        set { _canChangeEndOfLineLabels.Value = value; }
      }

      public bool CanChangeChartFrequency
      {
        get { return _canChangeChartFrequency.Value; }
        set { _canChangeChartFrequency.Value = value; }
      }

      public bool CanChangeComparisonTickers
      {
        get { return _canChangeComparisonTickers.Value; }
        set { _canChangeComparisonTickers.Value = value; }
      }      

      public bool DisableExcelConnect
      {
        get { return _disableExcelConnect.Value; }
        set { _disableExcelConnect.Value = value; }
      }

      public bool SupportsFdsStats
      {
        get { return _supportsFdsStats.Value; }
        set { _supportsFdsStats.Value = value; }
      }

      /// <summary>
      /// Copied unchanged into the new ChartBehavior; nothing here checks it for null or empty
      /// text.
      /// </summary>
      public string EmptyPlotMessage
      {
        get { return _emptyPlotMessage.Value; }
        set { _emptyPlotMessage.Value = value; }
      }

      /// <summary>
      /// The backing field is _supportedFrequency, but the name given to CreateProperty is this
      /// property's name, "SupportedFrequencyType".
      /// </summary>
      public FrequencyType SupportedFrequencyType
      {
        get { return _supportedFrequency.Value; }
        set { _supportedFrequency.Value = value; }
      }

      /// <summary>
      /// Seeded from the behavior's SizePlotsType member; the value is one of the entries in
      /// SizePlotTypeOptions.
      /// </summary>
      public SizePlotType SizePlotType
      {
        get { return _sizePlotType.Value; }
        set { _sizePlotType.Value = value; }
      }

      public bool CanChangeCalendar
      {
        get { return _canChangeCalendar.Value; }
        set { _canChangeCalendar.Value = value; }
      }

      public bool CanResampleEconSeries
      {
        get { return _canResampleEconSeries.Value; }
        set { _canResampleEconSeries.Value = value; }
      }

      #endregion

      #region Constructor

      /// <summary>
      /// The behavior is read only here, to seed the fields; nothing in this class writes to it
      /// afterward.
      /// </summary>
      public GenericChartTypeOptionsViewModel(ChartBehavior behavior, IServiceProvider services) : base(services)
      {
        // Sets the dialog height on the base view model before any property is created.
        Height = 650;
        // Each name string passed to CreateProperty matches the public property that wraps the
        // field, so renaming a property means changing its string too.
        _canAddPlots = CreateProperty("CanAddPlots", behavior.CanAddPlots);
        _canChangeCurrency = CreateProperty("CanChangeCurrency", behavior.CanChangeCurrency);
        _canAddSeries = CreateProperty("CanAddSeries", behavior.CanAddSeries);
        _canToggleGraphAllMode = CreateProperty("CanToggleGraphAllMode", behavior.CanToggleGraphAllMode);
        _canChangeEndOfLineLabels = CreateProperty("CanChangeEndOfLineLabels", behavior.CanChangeEndOfLineLabels);
        _canChangeComparisonTickers = CreateProperty("CanChangeComparisonTickers", behavior.CanChangeComparisonTickers);
        _canAddValuationLines = CreateProperty("CanAddValuationLines", behavior.CanAddValuationLines);
        _topPanelPlugin = CreateProperty("TopPanelPlugin", behavior.TopPanelPlugin);
        _disableExcelConnect = CreateProperty("DisableExcelConnect", behavior.DisableExcelConnect);
        _supportsDrawingTools = CreateProperty("SupportsDrawingTools", behavior.SupportsDrawingTools);
        _canToggleShowSeriesValues = CreateProperty("CanToggleShowSeriesValues", behavior.CanToggleShowSeriesValues);

        // One Checkable per end-of-line label enum value, in enum order; an item starts checked
        // only if the behavior's supported set contains that value. If the set holds two of the
        // values, those two start checked and the rest start unchecked.
        _endOfLineLabelTypes = new List<Checkable<EndOfLineLabelsType>>(
            from type in typeof(EndOfLineLabelsType).EnumAsEnumerable<EndOfLineLabelsType>()
            select new Checkable<EndOfLineLabelsType>(type, services, behavior.SupportedEndOfLineLabelsTypes.Contains(type)));

        // Built the same way for drawing tools, but membership is read through
        // behavior.SupportedDrawingTools.DrawingToolTypes, so that nested object must be non-null
        // when the dialog opens.
        _drawingToolTypes = new List<Checkable<DrawingTools>>(
            from type in typeof(DrawingTools).EnumAsEnumerable<DrawingTools>()
            select new Checkable<DrawingTools>(type, services, behavior.SupportedDrawingTools.DrawingToolTypes.Contains(type)));

        // The identifier sequences are stored as the behavior supplies them; only the string
        // properties above change their form.
        _idTypes = CreateProperty("IdTypes", behavior.PrimaryIdentifierTypes);
        _includedIdTypes = CreateProperty("IncludedIdTypes", behavior.IncludedTypeAheadIdentifierTypes);
        _excludedIdTypes = CreateProperty("ExcludedIdTypes", behavior.ExcludedTypeAheadIdentifierTypes);

        _supportsFdsStats = CreateProperty("SupportsFdsStats", behavior.SupportsFdsStats);
        _emptyPlotMessage = CreateProperty("EmptyPlotMessage", behavior.EmptyPlotMessage);
        _supportedFrequency = CreateProperty("SupportedFrequencyType", behavior.SupportedFrequencyType);
        _sizePlotType = CreateProperty("SizePlotType", behavior.SizePlotsType);
        _supportsMultiDimensionalComps = CreateProperty("SupportsMultiDimensionalComps", behavior.SupportsMultiDimensionalComps);
        _canChangeCalendar = CreateProperty("CanChangeCalendar", behavior.CanChangeCalendar);
        _canResampleEconSeries = CreateProperty("CanResampleEconSeries", behavior.CanResampleEconSeries);
        // Every field is assigned by the end of the constructor, so the property getters can read
        // Value safely once it returns.
        _canChangeChartFrequency = CreateProperty("CanChangeChartFrequency", behavior.CanChangeChartFrequency);
      }

      #endregion

      #region public methods

      /// <summary>
      /// Builds a new ChartBehavior from the current edited state, leaving the one passed to the
      /// constructor untouched.
      /// </summary>
      public ChartBehavior CreateModelObject()
      {
          // Arguments are positional and most are bool, so a swap in this list still compiles; the
          // order must match ChartBehavior's constructor exactly. The two LINQ queries keep only
          // checked items and are deferred, so they are filtered when enumerated, not at this
          // call. The literal true between SupportedFrequencyType and SupportsFdsStats has no
          // matching property here, so the dialog cannot change that argument.
          return new ChartBehavior(_idTypes.Value,
                                   _includedIdTypes.Value,
                                   _excludedIdTypes.Value,
                                   (from taggedType in EndOfLineLabelTypes where taggedType.IsChecked select taggedType.Value),
                                   (from taggedType in DrawingToolTypes where taggedType.IsChecked select taggedType.Value),
                                   _emptyPlotMessage.Value,
                                   CanAddPlots,
                                   CanChangeCurrency,
                                   CanAddSeries,
                                   CanToggleGraphAllMode,
                                   CanChangeEndOfLineLabels,
                                   CanChangeComparisonTickers,
                                   DisableExcelConnect,
                                   SupportsDrawingTools,
                                   CanAddValuationLines,
                                   CanToggleShowSeriesValues,
                                   TopPanelPlugin,
                                   SupportedFrequencyType,
                                   true,
                                   SupportsFdsStats,
                                   SupportsMultiDimensionalComps,
                                   SizePlotType,
                                   CanChangeCalendar,
                                   CanResampleEconSeries,
                                   CanChangeChartFrequency);
      }

      #endregion
    }
}
