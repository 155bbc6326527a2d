using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series
{
  /// <summary>
  /// Only members marked with JsonProperty are serialized; the primary source, the id map and the
  /// technical parameters are rebuilt by the constructor from the serialized data sources.
  /// </summary>
  [JsonObject(MemberSerialization.OptIn)]
  public sealed class SeriesBehavior : IEquatable<SeriesBehavior>
  {
    private readonly DataSourceReference _primaryDataSource;
    [JsonProperty("DataSources")]
    private readonly DataSourceReference[] _dataSources;
    private readonly IDictionary<string, DataSourceReference> _idToDataSourceReferenceMap;
    [JsonProperty("Label")]
    private string _label;
    [JsonProperty("Synonyms")]
    private IEnumerable<string> _synonyms;
    [JsonProperty("DrawStyleIds")]
    private IEnumerable<long> _drawStyleIds;
    [JsonProperty("DefaultStats")] 
    private IEnumerable<string> _defaultStats;
    private TechnicalParametersDefinition _technicalParameters;

    public DataSourceReference PrimaryDataSourceReference
    {
      get { return _primaryDataSource; }
    }

    public IEnumerable<DataSourceReference> DataSourceReferences
    {
      get { return _dataSources; }
    }

    public bool TryGetDataSourceReferenceFromId(string id, out DataSourceReference dataSourceReference)
    {
      return _idToDataSourceReferenceMap.TryGetValue(id, out dataSourceReference);
    }

    public DataSourceReference GetDataSourceReferenceFromId(string id)
    {
      return _idToDataSourceReferenceMap[id];
    }

    /// <summary>
    /// Identification for the series.
    /// </summary>
    [JsonProperty("Id")]
    public string Id { get; private set; }

    /// <summary>
    /// Title for the series as defined in the UI menus.
    /// </summary>
    [JsonProperty("MenuTitle")]
    public string MenuTitle { get; private set; }

    /// <summary>
    /// FQL expression for the series.
    /// </summary>
    [Obsolete("Use the data source instead")]
    public string FqlExpression
    {
      get { return PrimaryDataSourceReference.DataSource.Definition.FqlDataItem.Y.FqlCode; }
    }

    /// <summary>
    /// Caching duration of the FQL expression for this series.
    /// </summary>
    [Obsolete("Use the data source instead")]
    public TimeSpan CacheDuration
    {
      get { return PrimaryDataSourceReference.DataSource.Definition.FqlDataItem.Y.CacheTime; }
    }

    /// <summary>
    /// Label for the series as defined in the UI menus.
    /// </summary>
    public string Label
    {
      get
      {
        // A null or empty label falls back to MenuTitle.
        if (string.IsNullOrEmpty(_label))
        {
          return MenuTitle;
        }
        return _label;
      }
      set { _label = value; }
    }

    /// <summary>
    /// FQL expression for the series' label.
    /// </summary>
    [JsonProperty("LabelFqlExpression")]
    public string LabelFqlExpression { get; set; }

    /// <summary>
    /// Returns a value indicating whether the series can be compared to the main equity.
    /// </summary>
    [JsonProperty("CanBeCompared")]
    public bool CanBeCompared { get; set; }

    /// <summary>
    /// Returns a value indicating whether the series is hidden in UI.
    /// </summary>
    [JsonProperty("IsHidden")]
    public bool IsHidden { get; set; }

    /// <summary>
    /// Returns a value indicating whether the series can be indexed.
    /// </summary>
    [JsonProperty("CanBeIndexed")]
    public bool CanBeIndexed { get; set; }

    /// <summary>
    /// Returns a value indicating whether the series can be relative to another series.
    /// </summary>
    [JsonProperty("CanBeRelative")]
    public bool CanBeRelative { get; set; }

    /// <summary>
    /// Gets or sets whether the relative calculcation uses a divide operator
    /// instead of a subtraction operator.
    /// </summary>
    [JsonProperty("UseDivideRelativeCalcOverride")]
    public bool UseDivideRelativeCalcOverride { get; set; }

    /// <summary>
    /// Returns a value indicating if mnemonic needs ticker.
    /// </summary>
    [JsonProperty("NeedsTicker")]
    [Obsolete("Use the data source instead")]
    public bool NeedsTicker
    {
      get { return PrimaryDataSourceReference.DataSource.Definition.NeedsTicker; }
    }

    /// <summary>
    /// Returns a value indicating whether the series supports fiscal frequencies.
    /// </summary>
    [Obsolete("Use the data source instead")]
    [JsonProperty("SupportsFiscalFrequencies")]
    public bool SupportsFiscalFrequencies
    {
      get { return PrimaryDataSourceReference.DataSource.Definition.SupportsFiscalFrequencies; }
    }

    /// <summary>
    /// Returns a value indicating whether the series supports composite weightings.
    /// </summary>
    [JsonProperty("SupportsCompositeWeightings")]
    public bool SupportsCompositeWeightings { get; set; }

    /// <summary>
    /// Returns a value indicating whether the series supports composite returns.
    /// </summary>
    [JsonProperty("SupportsCompositeReturns")]
    public bool SupportsCompositeReturns { get; set; }

    /// <summary>
    /// Returns a value indicating whether the series supports annotations.
    /// </summary>
    [JsonProperty("SupportsAnnotations")]
    public bool SupportsAnnotations { get; set; }

    /// <summary>
    /// Returns a value indicating whether the series may be removed from a chart.
    /// </summary>
    [JsonProperty("Removable")]
    public bool Removable { get; set; }

    /// <summary>
    /// Returns a value indicating whether the time period range applies to this series.
    /// </summary>
    [JsonProperty("SupportsPeriod")]
    public bool SupportsPeriod { get; set; }

    /// <summary>
    /// Returns a value indicating whether the series supports the Y Axis.
    /// </summary>
    [JsonProperty("SupportsYAxis")]
    public bool SupportsYAxis { get; set; }

    /// <summary>
    /// Gets or sets the default frequency for the series.
    /// </summary>
    [JsonProperty("DefaultFrequency")]
    public string DefaultFrequency { get; set; }

    /// <summary>
    /// Returns the group name to which the series belongs.
    /// </summary>
    [JsonProperty("AxisGroupName")]
    public string AxisGroupName { get; set; }

    /// <summary>
    /// Gets or sets the tooltip header for this series.
    /// </summary>
    [JsonProperty("TooltipHeader")]
    public string TooltipHeader { get; set; }

    /// <summary>
    /// Gets or sets the tooltip format for this series.
    /// </summary>
    [JsonProperty("TooltipSeries")]
    public string TooltipSeries { get; set; }

    /// <summary>
    /// Gets or sets the tooltip format for this series when the
    /// universe has multiple identifiers.
    /// </summary>
    [JsonProperty("MultipleIdentifierTooltipSeries")]
    public string MultipleIdentifierTooltipSeries { get; set; }

    /// <summary>
    /// Gets or sets the FdsChart label mask for this series when the
    /// universe has multiple identifiers.
    /// </summary>
    [JsonProperty("MultipleIdentifierLabelMask")]
    public string MultipleIdentifierLabelMask { get; set; }

    /// <summary>
    /// Gets or sets whether the user can modify the settings.
    /// </summary>
    [JsonProperty("UserCanModifyDataModeSettings")]
    public bool UserCanModifyDataModeSettings { get; set; }

    /// <summary>
    /// Gets the series synonyms.
    /// </summary>
    public IEnumerable<string> Synonyms {
      get { return _synonyms; }
      set { _synonyms = value; }
    }

    /// <summary>
    /// Gets or sets the FDSChart attributes.
    /// </summary>
    [JsonProperty("FdsChartAttributes")]
    public IDictionary<string, string> FdsChartAttributes { get; set; }

    /// <summary>
    /// Gets the draw style ids.
    /// </summary>
    public IEnumerable<long> DrawStyleIds
    {
      get { return _drawStyleIds; }
      set
      {
        if (value == null)
        {
          throw new ArgumentNullException("value");
        }
        // The incoming sequence is copied, so later changes to the caller's collection do not
        // reach this behavior.
        _drawStyleIds = new List<long>(value);
      }
    }

    public IEnumerable<string> DefaultStats
    {
      get { return _defaultStats; }
      set
      {
        if (value == null)
        {
          throw new ArgumentNullException("value");
        }
        // Unlike DrawStyleIds this keeps the caller's reference, so With shares one DefaultStats
        // sequence between the copy and the source.
        _defaultStats = value;
      }
    }
    public TechnicalParametersDefinition TechnicalParameter 
    {
      get { return _technicalParameters; }
    }
    public bool SupportsIntradayMode()
    {
      return DataSourcesSupportIntraday(DataSourceReferences);
    }

    private static bool DataSourcesSupportIntraday(IEnumerable<DataSourceReference> dataSources)
    {
      // Only the primary source is consulted; intraday support on a non-primary source does not
      // count.
      return dataSources.Any(d => d.IsPrimary && d.DataSource.Definition.IsIntradayValid);
    }

    /// <summary>
    /// Wraps the given source in a calculation whose intraday and historical inputs both read it
    /// under the key "Value", and points every draw style role at the new role.
    /// </summary>
    private static DataSourceReference WithTransformation(DataSourceReference sourceWithoutTransformation,
      string transformationId, string newRole)
    {
      TransformationDefinition useLastYearForYtdTransformation = new TransformationDefinition(transformationId,
        new Dictionary<string, string>(), sourceWithoutTransformation.DataSource.Definition.TechnicalParameters.TechnicalParameters);
      var intradayDefinition =
        new CalculationIntradayDefinition(
          new Dictionary<string, DefinitionInfo>
          {
            {"Value", new DefinitionInfo(sourceWithoutTransformation.DataSource.Definition)}
          });
      var historicalDefinition =
        new CalculationHistoricalDefinition(DataItemDefinition.Default.With(types:
          new DataTypes(DataType.String, DataType.Date)),
          new Dictionary<string, DefinitionInfo>
          {
            {"Value", new DefinitionInfo(sourceWithoutTransformation.DataSource.Definition)}
          });
      var newDefinition = new CalculationDataItemDefinition(newRole,
        useLastYearForYtdTransformation, CalculationDataItemDefinition.DefaultArguments,
        intradayDefinition, historicalDefinition);
      IDictionary<string, string> newDrawStyleRoles = new Dictionary<string, string>();
      foreach (var dsr in sourceWithoutTransformation.DrawStyleRoles)
      {
        newDrawStyleRoles.Add(dsr.Key, newRole);
      }
      // The derived source is never primary, so the original primary stays the single primary the
      // constructor requires.
      return new DataSourceReference(
        new DataSourceDescriptor(newDefinition, sourceWithoutTransformation.DataSource.ChartInfo), false,
        isShownInReportView: false, isReportViewOptional: false, drawStyleRoles: newDrawStyleRoles, isDynamicallyGenerated: true);
    }

    /// <summary>
    /// Adds the "AlternatingDaysColor" and "OffHourColor" sources derived from the primary source,
    /// but only when a primary exists and it is intraday valid; otherwise the map is left
    /// unchanged.
    /// </summary>
    private static void AddDynamicallyGeneratedDataSources(IDictionary<string, DataSourceReference> dataSourceReferences )
    {
      Contract.Requires(dataSourceReferences != null);
      var hasPrimaryDataSourceReference = dataSourceReferences.Values.FirstOrDefault(dsr => dsr.IsPrimary);
      if (hasPrimaryDataSourceReference == null)
      {
        return;
      }

      if (!DataSourcesSupportIntraday(dataSourceReferences.Values))
      {
        return;
      }

      var alternatingDaysDataSourceReference = WithTransformation(hasPrimaryDataSourceReference, "AlternatingDaysTransformation", "AlternatingDaysColor");
      // The indexer overwrites an existing entry of the same key, so running this twice replaces
      // rather than duplicates the derived sources.
      dataSourceReferences["AlternatingDaysColor"] = alternatingDaysDataSourceReference;

      var offHourColorDataSourceReference = WithTransformation(hasPrimaryDataSourceReference, "OffHourColorTransformation", "OffHourColor");
      dataSourceReferences["OffHourColor"] = offHourColorDataSourceReference;
    }

    [JsonConstructor]
    public SeriesBehavior(string id, string menuTitle, IEnumerable<DataSourceReference> dataSources)
    {
      Contract.Requires(id != null);
      Contract.Requires(menuTitle != null);
      Contract.Requires(dataSources != null && dataSources.Count() >= 1);
      Contract.Requires(dataSources.Count(ds => ds.IsPrimary) == 1);

      // An empty label makes Label fall back to MenuTitle, so a fresh behavior shows its menu
      // title until a label is set.
      _label = string.Empty;
      _synonyms = Enumerable.Empty<string>();
      _drawStyleIds = new List<long>();
      _defaultStats = new List<string>();
      Id = id;
      MenuTitle = menuTitle;
      // Keys are each source's DataItemId, and ToDictionary throws on a duplicate id, so two
      // sources with the same data item cannot share one behavior.
      _idToDataSourceReferenceMap = dataSources.ToDictionary(dataSourceReference => dataSourceReference.DataSource.Definition.DataItemId, dataSourceReference => dataSourceReference);
      // Parameters from every source are concatenated as they come; duplicates across sources are
      // kept.
      List<string> technicalParameter = new List<string>();
      foreach (var dataSourceReference in dataSources)
      {
        technicalParameter.AddRange(dataSourceReference.DataSource.Definition.TechnicalParameters.TechnicalParameters);
      }
      _technicalParameters = new TechnicalParametersDefinition(technicalParameter);
      // Single throws unless exactly one source is primary, which backs the contract above at run
      // time.
      _primaryDataSource = dataSources.Single(ds => ds.IsPrimary);
      // The array is taken from the map rather than the input, so it holds exactly one entry per
      // id and its order follows the dictionary, not the argument.
      _dataSources = _idToDataSourceReferenceMap.Values.ToArray();
      LabelFqlExpression = string.Empty;
      CanBeCompared = true;
      CanBeIndexed = true;
      CanBeRelative = true;
      SupportsCompositeReturns = false;
      SupportsCompositeWeightings = false;
      Removable = true;
      SupportsAnnotations = true;
      SupportsYAxis = true;
      SupportsPeriod = true;
      DefaultFrequency = string.Empty;
      AxisGroupName = string.Empty;
      FdsChartAttributes = new Dictionary<string, string>();
      TooltipHeader = string.Empty;
      TooltipSeries = string.Empty;
      MultipleIdentifierTooltipSeries = string.Empty;
      MultipleIdentifierLabelMask = string.Empty;
      UserCanModifyDataModeSettings = true;
    }

    /// <summary>
    /// Works on a copy of the map and returns a new behavior; this instance is not changed.
    /// </summary>
    public SeriesBehavior InjectDynamicSources()
    {
      Dictionary<string, DataSourceReference> dataSourceReferences =
        new Dictionary<string, DataSourceReference>(_idToDataSourceReferenceMap);
      AddDynamicallyGeneratedDataSources(dataSourceReferences);
      // The new map keys the derived sources by role name while the constructor rekeys by
      // DataItemId, so their definitions must yield distinct ids or construction throws.
      return With(dataSources: dataSourceReferences.Values);
    }

    /// <summary>
    /// Null arguments keep this instance's values, so a null label cannot clear the label. Id, menu
    /// title and data sources are passed to the constructor, which also rebuilds the primary source
    /// and technical parameters.
    /// </summary>
    public SeriesBehavior With(string id = null, string menuTitle = null, IEnumerable<DataSourceReference> dataSources = null,
      string label = null)
    {
      Contract.Requires(dataSources == null || (dataSources.Count() > 0 && dataSources.Count(ds => ds.IsPrimary) == 1));
      Contract.Ensures(Contract.Result<SeriesBehavior>() != null);
      // Synonyms are copied by reference into the result.
      var seriesBehavior = new SeriesBehavior(id ?? Id, menuTitle ?? MenuTitle, dataSources ?? DataSourceReferences)
      {
        AxisGroupName = AxisGroupName,
        CanBeCompared = CanBeCompared,
        CanBeIndexed = CanBeIndexed,
        CanBeRelative = CanBeRelative,
        DefaultFrequency = DefaultFrequency,
        DrawStyleIds = new List<long>(DrawStyleIds),
        FdsChartAttributes = new Dictionary<string, string>(FdsChartAttributes),
        IsHidden = IsHidden,
        Label = label ?? Label,
        LabelFqlExpression = LabelFqlExpression,
        SupportsCompositeReturns = SupportsCompositeReturns,
        SupportsCompositeWeightings = SupportsCompositeWeightings,
        UseDivideRelativeCalcOverride = UseDivideRelativeCalcOverride,
        DefaultStats = DefaultStats,
        Synonyms = Synonyms,
        SupportsYAxis = SupportsYAxis,
        SupportsPeriod = SupportsPeriod,
        SupportsAnnotations = SupportsAnnotations,
        Removable = Removable,
        TooltipHeader = TooltipHeader,
        TooltipSeries = TooltipSeries,
        MultipleIdentifierTooltipSeries = MultipleIdentifierTooltipSeries,
        MultipleIdentifierLabelMask = MultipleIdentifierLabelMask,
        UserCanModifyDataModeSettings = UserCanModifyDataModeSettings
      };
      return seriesBehavior;
    }

    public override bool Equals(object right)
    {
      if (right == null)
      {
        return false;
      }
      if (object.ReferenceEquals(this, right))
      {
        return true;
      }
      if (this.GetType() != right.GetType())
      {
        return false;
      }
      return this.Equals(right as SeriesBehavior);
    }

    /// <summary>
    /// Hashes only Id, which Equals also compares, so equal behaviors always get equal hashes.
    /// </summary>
    public override int GetHashCode()
    {
      return Id.GetHashCode();
    }

    public bool Equals(SeriesBehavior other)
    {
      if (other == null)
      {
        return false;
      }
      // The obsolete properties compared here read through the primary source, so both sides need
      // a primary source with a full definition or this throws.
      return Id.Equals(other.Id)
        && MenuTitle.Equals(other.MenuTitle)
        && AxisGroupName.Equals(other.AxisGroupName)
        && CacheDuration.Equals(other.CacheDuration)
        && CanBeCompared == other.CanBeCompared
        && CanBeIndexed == other.CanBeIndexed
        && CanBeRelative == other.CanBeRelative
        && DefaultFrequency.Equals(other.DefaultFrequency)
        && DrawStyleIds.SequenceEqual(other.DrawStyleIds)
        && FdsChartAttributes.SequenceEqual(other.FdsChartAttributes)
        && IsHidden == other.IsHidden
        && Label.Equals(other.Label)
        && LabelFqlExpression.Equals(other.LabelFqlExpression)
        && NeedsTicker == other.NeedsTicker
        && SupportsCompositeWeightings == other.SupportsCompositeWeightings
        && SupportsCompositeReturns == other.SupportsCompositeReturns
        && SupportsAnnotations == other.SupportsAnnotations
        && Removable == other.Removable
        && TooltipHeader == other.TooltipHeader
        && TooltipSeries == other.TooltipSeries
        && MultipleIdentifierTooltipSeries == other.MultipleIdentifierTooltipSeries
        && MultipleIdentifierLabelMask == other.MultipleIdentifierLabelMask
        && SupportsYAxis == other.SupportsYAxis
        && SupportsPeriod == other.SupportsPeriod
        && SupportsFiscalFrequencies == other.SupportsFiscalFrequencies
        && UseDivideRelativeCalcOverride == other.UseDivideRelativeCalcOverride
        && UserCanModifyDataModeSettings == other.UserCanModifyDataModeSettings
        && PrimaryDataSourceReference == other.PrimaryDataSourceReference
        && _dataSources.Length == other._dataSources.Length
        && !this._dataSources.Except(other._dataSources).Any();
    }

    /// <summary>
    /// Copies through With, so it carries the same sharing and omissions as With.
    /// </summary>
    public static SeriesBehavior DeepClone(SeriesBehavior other)
    {
      return other.With();
    }
  }
}
