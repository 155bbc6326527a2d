namespace BelreVo.Platform.Application.ICS.Model {
  using System;
  using System.Collections.Generic;
  using System.Diagnostics.Contracts;
  using System.Linq;

  using BelreVo.Interop.WelleDorUnicode;
  using BelreVo.Platform.Application.ICS.Core;
  using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
  using BelreVo.Platform.Application.ICS.Core.Logging;
  using BelreVo.Platform.Application.ICS.General;
  using BelreVo.Platform.Application.ICS.General.Drawings;
  using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
  using BelreVo.Platform.Application.ICS.Model.Axis;
  using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
  using BelreVo.Platform.Application.ICS.Model.Drawings;
  using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
  using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
  using BelreVo.Platform.Application.ICS.Utilities;

  using FdsChartUtilities = BelreVo.Platform.Application.ICS.Utilities.FdsChartUtilities;
  using DrawStyle = BelreVo.Interop.WelleDor.DrawStyle;

  public abstract class DrawingSeries : ICS_Series {
    public const string CrosshairsDrawMarker = "CrosshairsDrawMarker";
    public const string InteractivityClampToPlot = "InteractivityClampToPlot";

    [ContractVerification(false)]
    public abstract SeriesDrawingToolType SeriesBasedToolType();

    public abstract bool IsTickerBasedTool();

    protected abstract string GenerateTooltipText();

    public abstract string SingleToolName {
      get;
    }

    public abstract string PluralToolName {
      get;
    }

    /// <summary>
    /// Always succeeds. The map comes from GetDrawStyleRoleMap whatever drawStyle is passed.
    /// </summary>
    public sealed override bool TryGetDrawStyleRoleMap(IcsDrawStyle drawStyle, out IDictionary<string, ICS_Data> roleToDataMap) {
      roleToDataMap = this.GetDrawStyleRoleMap();
      return true;
    }

    public override bool SupportsSeriesColoringFramework {
      get {
        return false;
      }
    }

    [Obsolete]
    protected void SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(int idx, ICS_Data child) {
      // The cast needs DataSet to be an IList. An index outside the list pads it with null slots
      // up to ten entries before the assignment.
      IList<ICS_Data> dataSource = (IList<ICS_Data>)base.DataGroup.DataSet;
      if (idx < 0 || idx >= dataSource.Count) {
        for (int i = dataSource.Count; i < 10; ++i) {
          dataSource.Add(null);
        }
      }

      dataSource[idx] = child;
      // The child's data-change event is connected as soon as the child is stored.
      this.ConnectDataPointsChangedEvent(child);
    }

    public override ISeriesColorSetting ColorSetting {
      get {
        return base.ColorSetting;
      }
      set {
        Contract.Requires(null != value);
        base.ColorSetting = value;

        var solidColorSetting = value as SolidColorSetting;
        if (solidColorSetting != null) {
          if (solidColorSetting.IsAutomatic) {
            // An automatic colour is recorded as defaulted instead of a fixed colour value, so the
            // chart keeps choosing it.
            this.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.SeriesColor, "ICS_ATTRIBUTE_DEFAULTED");
          }
          else {
            this.SetAttribute(
              FdsChartConstants.SeriesColor,
              FdsChartUtilities.ColorToFdsChartAttributeValue(solidColorSetting.Color).ToString());
          }
        }
      }
    }

    /// <summary>
    /// Frequency attribute pair holding the value "0".
    /// </summary>
    public static readonly KeyValuePair<string, string> FdsChartDefaultFrequencyAttribute =
      new KeyValuePair<string, string>(FdsChartConstants.Frequency, "0");

    /// <summary>
    /// The value role is bound to the deduced primary source, which may throw when no source can be
    /// deduced.
    /// </summary>
    protected virtual IDictionary<string, ICS_Data> GetDrawStyleRoleMap() {
      var primaryDataSource = this.GetDefaultPrimaryDataSource();
      return new Dictionary<string, ICS_Data> {
        { LineDrawStyleCategory.Instance.ValueDrawStyleRole, primaryDataSource }
      };
    }

    public override SeriesEndOfLineLabelsMode EndOfLineLabelsMode {
      protected set { }
      get {
        return base.EndOfLineLabelsMode;
      }
    }

    public override bool SupportsIntradayFrequencies {
      get {
        return true;
      }
    }

    public override bool GetSupportsCurrency() {
      return false;
    }

    /// <summary>
    /// The tooltip is rebuilt each time from GenerateTooltipText, then copied to the user
    /// attributes, the stored extra attributes and the chart.
    /// </summary>
    public void UpdateTooltip(bool refreshChart) {
      this._tooltip = this.GenerateTooltipText();
      this.ObjectAttributes.SetUserAttributes(new List<string> {
        string.Format("{0}={1}", FdsChartConstants.TooltipText, this._tooltip)
      });

      // Only the first ExtraAttributes entry whose key matches TooltipText, compared without
      // regard to case, is rewritten. If no entry matches, ExtraAttributes is left as it was.
      for (int i = 0; i < this.DrawingData.ExtraAttributes.Count; i++) {
        if (FdsChartUtilities.GenerateAttributePair(this.DrawingData.ExtraAttributes[i]).Key.Equals(FdsChartConstants.TooltipText, StringComparison.OrdinalIgnoreCase)) {
          this.DrawingData.ExtraAttributes[i] = FdsChartUtilities.GenerateAttributeString(FdsChartConstants.TooltipText, this._tooltip);
          break;
        }
      }

      // The tooltip is written straight to the chart object. Repainting is optional so callers
      // that batch changes can pass false and refresh once.
      this._state.GetChart().SetAttribute(this.Name, SetFlags.SET_NO_FLAGS, FdsChartConstants.TooltipText, this._tooltip);
      if (refreshChart) {
        this._state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
      }
    }

    public sealed override void UpdateTooltip() {
      this.UpdateTooltip(true);
    }

    public BaseDrawingData DrawingData { get; private set; }

    /// <summary>
    /// Applies ConfigurationOptions.
    /// </summary>
    /// <param name="configurationOptions">Options to apply. Must be non-null</param>
    public void ApplyConfigurationOptions(IEnumerable<ConfigurationOption> configurationOptions) {
      Contract.Requires(configurationOptions != null);

      foreach (ConfigurationOption option in configurationOptions) {
        // The unmanaged attributes option is merged with the one already held rather than
        // replacing it. Every other option is applied as given.
        if (option.Descriptor.Id == "UnmanagedAttributes") {
          // do some fancy footwork to merge the attributes
          var myAttrOpts =
            DrawingData.GetConfigurationOptions().Where(opt => opt.Descriptor.Id == "UnmanagedAttributes").
              FirstOrDefault();

          if (myAttrOpts != null) {
            var myAttrs = myAttrOpts.Value as Attributes;
            var passedAttrs = option.Value as Attributes;

            // A descriptor with this id must carry an Attributes value on both sides, otherwise
            // the merge cannot go on.
            if (myAttrs == null || passedAttrs == null) {
              throw new InvalidOperationException("A ConfigurationOption<T> has the UnmanagedAttributeId but does not contain Attributes!");
            }

            var merged = new Attributes();
            // Union removes only identical pair strings. When both sides carry the same key with
            // different values, the passed pair comes later and wins through Change. For example,
            // "A=1" held and "A=2" passed give A=2.
            foreach (string attrPair in myAttrs.GetAllAttributes().Union(passedAttrs.GetAllAttributes())) {
              var parsed = FdsChartUtilities.GenerateAttributePair(attrPair);
              merged.Change(parsed.Key, parsed.Value);
            }

            // Only the merged option is applied; continue skips the plain apply below. When
            // nothing is held yet, the passed option falls through and is applied unchanged.
            DrawingData.ApplyConfigurationOption(new ConfigurationOption<Attributes>(option.Descriptor, merged));
            continue;
          }
        }

        this.DrawingData.ApplyConfigurationOption(option);
      }
    }

    /// <summary>
    /// Applies ConfigurationOptions and immediately updates the FdsChartAttributes
    /// associate with our name. (Does not transmit changes to Chart.)
    /// </summary>
    /// <param name="configurationOptions">Options to apply. Must be non-null</param>
    /// <remarks>Overrides of this method should either call this base implementation,
    /// or call the version in Data.</remarks>
    public virtual void ApplyConfigurationOptionsAttributesToFdsChart(IEnumerable<ConfigurationOption> configurationOptions) {
      Contract.Requires(configurationOptions != null);
      // Options go into DrawingData first, because both pushes below read from it.
      this.ApplyConfigurationOptions(configurationOptions);
      this.ApplyConfigurationOptionsAttributesToFdsChart();
      this.ApplyConfigurationOptionsDataToFdsChart();
    }

    private void ApplyConfigurationOptionsAttributesToFdsChart() {
      var generated =
        _state.ServiceProvider.GetServiceOrThrow<IDrawingToolConfigurationOptionService>().GenerateAlvatecChartAttributesFromOptions(
            this.DrawingData.ToolType, this.DrawingData.GetConfigurationOptions());
      // The generated attributes update the existing chart object and include series-based
      // properties.
      this._state.GetChart().SetAttributes(
        this.Name, SetFlags.SET_PROPERTY_FLAG | SetFlags.SET_NO_FLAGS, generated);

      // No refresh here; the tooltip is set along with the other attributes without a repaint of
      // its own.
      this.UpdateTooltip(refreshChart: false);
    }

    protected virtual void ApplyConfigurationOptionsDataToFdsChart() { }

    /// <summary>
    /// Operationally identical to accessing <see cref="DrawingData"/>'s <see cref="GetConfigurationOptions()"/> method.
    /// </summary>
    /// <returns>The available ConfigurationOptions for this series.</returns>
    public IEnumerable<ConfigurationOption> GetConfigurationOptions() {
      return this.DrawingData.GetConfigurationOptions();
    }

    /// <summary>
    /// Must ensure the chart has the attributes reflected by the ConfigurationOptions present
    /// in the DrawingData.
    ///
    /// Will be called after the series is added to the chart.
    /// </summary>
    protected sealed override void PostAdd() {
      IDrawingToolConfigurationOptionService optionService =
        _state.ServiceProvider.GetServiceOrThrow<IDrawingToolConfigurationOptionService>();

      // Defaults for the tool type go into DrawingData before any attribute is generated, so the
      // first push already carries them.
      this.DrawingData.ApplyDefaultConfigurationOptions(optionService.GetDefaultOptions(this.DrawingToolType));

      // Attributes are pushed twice on purpose. The first pass gives the chart the option-derived
      // attributes that subclasses may read, the dependent step can then change state such as
      // Frequency, and the second pass sends that result back out.
      this.ApplyConfigurationOptionsAttributesToFdsChart();
      this.ApplyFdsChartDependentAttributes();
      this.ApplyConfigurationOptionsAttributesToFdsChart();
    }

    protected virtual void ApplyFdsChartDependentAttributes() {
    }

    internal override SeriesMenuInfo GetMenuInfo() {
      return new SeriesMenuInfo() {
        IsDrawingTool = true,
        SupportsAddSeries = true,
        SupportsYAxis = true,
        YAxis = this.GetSelectedAxis(),
        SupportsRemoveTool = true,
        SingleToolName = this.SingleToolName,
        PluralToolName = this.PluralToolName,
        DrawingToolType = this.DrawingToolType
      };
    }

    private General.Drawings.DrawingTools DrawingToolType {
      get {
        // Without DrawingData the tool type reads as None instead of throwing.
        return this.DrawingData != null ? this.DrawingData.ToolType : General.Drawings.DrawingTools.Unknown;
      }
    }

    /// <summary>
    /// Checks whether the tool supports nonunique x values.
    /// </summary>
    /// <returns>Whether or not the tool supports nonunique frequencies</returns>
    protected override bool SupportsNonUniqueFrequency() {
      // Support is read from the attribute on the tool type's enum value.
      return this.DrawingToolType.GetAttribute<SupportsNonUniqueXValuesAttribute>().Suppported;
    }

    public virtual bool IsSeriesBasedTool() {
      return this.SeriesBasedToolType() != SeriesDrawingToolType.NotSeries;
    }

    public virtual bool IsPlotBasedTool() {
      return true;
    }

    #region Tenor Calculation (Workaround)
    /// <summary>
    /// Should the chart make use of the tenor calculation workaround
    /// (defaults to exceptions to the framework of each derived type)?
    /// </summary>
    public override bool TenorCalculationComponent {
      get { return false; }
    }
    #endregion

    /// <summary>
    /// Check if drawing data supports custom FDS chart attributes.
    /// </summary>
    /// <returns>Returns true if the drawing data supports custom attributes.</returns>
    public virtual bool SupportsCustomAttributes() {
      // Without DrawingData custom attributes are reported as unsupported.
      if (this.DrawingData == null) {
        return false;
      }

      return this.DrawingData.SupportsCustomAttributes();
    }

    public override IEnumerable<ICS_Series> SetAttribute(string attributeName, string attributeValue) {
      this.ObjectAttributes.ChangeUserAttribute(attributeName, attributeValue);
      // Every attribute change regenerates and pushes all option-derived attributes and the
      // tooltip.
      this.ApplyConfigurationOptionsAttributesToFdsChart();
      return new List<ICS_Series>() { this };
    }

    /// <summary>
    /// Updates the custom attributes in the xml data file with what is
    /// in the chart.
    /// This should only be called on a drawing series that has DrawingData 
    /// is non-null.
    /// </summary>
    public void UpdateCustomAttributes() {
      if (this.DrawingData == null || !this.SupportsCustomAttributes()) {
        return;
      }

      // The series is asked for its own XML. A null answer is logged, and malformed XML is
      // ignored, so in both cases ExtraAttributes stays as it was.
      string chartXml = _state.GetChart().ObjectAction<string>(this.Name, ActionFlags.ACTION_NO_FLAGS, "GetXMLSnippit", null);
      if (chartXml == null) {
        AtlasLogger.Info(string.Format("The chart failed to give XML when requested for the series '{0}'", this.Name));
        return;
      }

      System.Xml.XmlDocument xmlDocument = new System.Xml.XmlDocument();
      try {
        xmlDocument.LoadXml(chartXml);
      }
      catch (System.Xml.XmlException) {
        return;
      }

      System.Xml.XmlNamespaceManager xmlNamespaceManager = new System.Xml.XmlNamespaceManager(xmlDocument.NameTable);
      xmlNamespaceManager.AddNamespace("ns", "http://xml.belrevo.com/chart");
      string expression = string.Format("/ns:FDSChart/ns:FDSSeries[@ID='{0}']/ns:FDSAttributes/ns:Attr", this.Name);
      System.Xml.XmlNodeList xmlNodes = xmlDocument.SelectNodes(expression, xmlNamespaceManager);
      // When the snippet holds no attribute nodes, the current ExtraAttributes are kept rather
      // than cleared.
      if (xmlNodes == null || xmlNodes.Count == 0) {
        return;
      }

      // ExtraAttributes is replaced as a whole with the chart's current pairs, in document order.
      this.DrawingData.ExtraAttributes.Clear();
      foreach (System.Xml.XmlElement xmlElement in xmlNodes) {
        this.DrawingData.ExtraAttributes.Add(xmlElement.InnerText);
      }

      var updatedAttrs = new Dictionary<string, string>(
        FdsChartUtilities.GenerateAttributeDictionary(this.DrawingData.ExtraAttributes));

      // Only the unmanaged attributes option is taken back from the chart pairs. Managed options
      // in DrawingData are left as they are.
      var unmanagedAttrs =
        _state.ServiceProvider.GetServiceOrThrow<IDrawingToolConfigurationOptionService>()
          .GenerateOptionsFromAlvatecChartAttributes(this.DrawingToolType, updatedAttrs, this.DrawingData.GetConfigurationOptions())
          .Where(opt => opt.Descriptor.Id == "UnmanagedAttributes")
          .FirstOrDefault();

      if (unmanagedAttrs != null) {
        this.DrawingData.ApplyConfigurationOption(unmanagedAttrs);
      }
    }

    /// <summary>
    /// It's easier to punt on this than to spend the time figuring out the serialization.
    /// This classs is always part of the chart.
    /// </summary>
    public override bool IsEditable {
      get { return false; }
    }

    /// <summary>
    /// Not everyone needs it.
    /// This is on the main dataseries for now.
    /// </summary>
    public override bool IsDoubleClickable {
      get { return false; }
    }

    /// <summary>
    /// Find out if the tool is referencing another series for its data.
    /// </summary>   
    public override bool IsReferencingSharedData {
      get { return DrawingToolBehaviors.GetBehavior(this.DrawingData.ToolType).RefersToPrimarySeriesData; }
    }

    public override bool IsPlotEnumerable { get { return false; } }

    public virtual void CorrectAxisPlacement() {
    }

    public virtual void CorrectAxisPlacementNoTranslate() {
    }

    /// <summary>
    /// This method looks over the data set and tries to guess which item
    /// is the primary data source for this drawing tool. 
    /// This method intentionally doesn't cache the result of the deduction
    /// because the DataSet may change between calls.
    /// Found some number of items not null. Of that set
    /// If there is one element - that is the result.
    /// If all the elements have is as parent then the element at index 2 is the date source
    /// If all the elements have the same non null parent then get default primary date source
    /// from the parent.
    /// </summary>
    /// <returns>The most probable primary data source for the tool</returns>
    private ICS_Data SiftForMostProbablePrimaryDataSource() {
      // Empty and single-item data sets are settled before the parent checks, so an empty set
      // returns null from the branch below instead of throwing.
      IList<ICS_Data> nonNullItems = new List<ICS_Data>(base.DataGroup.DataSet.WhereNotNull());

      if (nonNullItems.Count == 1) {
        return nonNullItems.First();
      }

      // All on an empty list is true, so an empty data set ends here and returns null. When every
      // item is parented by this tool, the third non-null item is taken, and null if there are
      // fewer than three.
      if (nonNullItems.All(dataItem => this == dataItem.Parent)) {
        return nonNullItems.ElementAtOrDefault(2);
      }

      // ReSharper disable once SuspiciousTypeConversion.Global
      var commonNonNullParent = nonNullItems.First().Parent as ICS_Series;
      // The items must all share one parent series, and that series picks the source. Mixed
      // parents end in the exception below.
      if (commonNonNullParent != null && nonNullItems.All(item => commonNonNullParent == item.Parent)) {
        return commonNonNullParent.GetDefaultPrimaryDataSource();
      }

      throw new InvalidOperationException("Could not deduce the primary data source for a drawing tool");
    }

    public override ICS_Data GetDefaultPrimaryDataSource() {
      return this.SiftForMostProbablePrimaryDataSource();
    }

    public void SetAxisStateFrom(ICS_Series s) {
      this.IsAutoAxis = s.IsAutoAxis;
      this.AxisNum = s.AxisNum;
      this.UpdateChartAxis();
    }

    /// <summary>
    /// By default DrawingSeries don't need to be drawn with any team.
    /// </summary>
    internal override IEnumerable<ICS_Data> DataForDataView {
      get { return Enumerable.Empty<ICS_Data>(); }
    }

    /// <summary>
    /// Sets extra attributes for drawing tool: splits attributes into attribute-pairs
    /// </summary>
    /// <param name="attrs">The extra attributes</param>
    protected virtual void SetExtraAttributes(IList<string> attrs) {
      // we have no use for it.
    }

    /// <summary>
    /// Only MathDrawing series need to have see-saw functionality.
    /// It's safe to leave this unimplemented for all other tools.
    /// </summary>
    public override void AddOrRemovePlotModeTransdformationIfNeeded() {
      // nothing
    }

    /// <summary>
    /// Many drawing tools should have sensible values here by default, so apply those defaults.
    /// </summary>
    void ApplyDefaultDrawingSeriesAttributes() {
      this.ObjectAttributes.ChangeUserAttribute(string.Format("{0}=False", CrosshairsDrawMarker));
      this.ObjectAttributes.ChangeUserAttribute(string.Format("{0}=False", InteractivityClampToPlot));
    }

    /// <summary>
    /// Drawings support a custom blacklist of attributes that are not applied.
    /// </summary>
    protected override void ApplyCustomAttributesToChart() {
      if (!this.SupportsCustomAttributes()) {
        return;
      }

      // A null blacklist lets every pair through.
      HashSet<string> blacklist = this.CustomAttributeBlacklist();
      var unblacklistedAttrs = new Dictionary<string, string>();
      foreach (var attrPair in this.DrawingData.ExtraAttributes) {
        string key, value;
        Globals.SplitAttribute(attrPair, out key, out value);

        // When a key appears more than once, the last pair wins.
        if (blacklist == null || !blacklist.Contains(key)) {
          unblacklistedAttrs[key] = value;
        }
      }

      this.ObjectAttributes.SetUserAttributes(unblacklistedAttrs);
    }

    protected virtual HashSet<string> CustomAttributeBlacklist() {
      return null;
    }


    /// <summary>
    /// Constructor, also creates the object on the back end of the chart.
    /// So it needs graphsets, pointsets, and attributes.
    /// </summary>
    /// <param name="state">ICS_State object</param>
    /// <param name="drawingData">The drawingData object to store in the tool itself</param>
    /// <param name="dataGroup">A pointer back to the data group object this tool is connected to.</param>
    /// <param name="seriesId">the name of the series</param>
    /// <param name="seriesName">the value of the series</param>
    /// <param name="attrs">initial attributes that should be associated with the chart object</param>
    /// <param name="label">A title that could be displayed with a legend</param>
    /// <param name="drawStyle">The draw style to display the tool with</param>
    /// <param name="xAxis">The x axis for the drawing.</param>
    protected DrawingSeries(ICS_State state, BaseDrawingData drawingData, IDataGroup dataGroup, string seriesId, string seriesName, IList<string> attrs, string label, IcsDrawStyle drawStyle, IXAxis xAxis = null)
      : base(state, dataGroup, null, seriesId, attrs, label, EndOfLineLabelsType.None, new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_LINE), xAxis) {
      Contract.Requires(seriesName != null);

      // DrawingData is stored before the virtual calls below, because overrides run before the
      // derived constructor body and may read it.
      this.DrawingData = drawingData;
      this.DrawingData.Name = seriesName;

      // Add some attributes to the object on the fdschart side
      this.SetExtraAttributes(attrs);

      // The requested draw style goes to the chart as an attribute, while the base is always built
      // with a line style.
      this.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.DrawStyle, ((int)drawStyle.FdsChartDrawStyle).ToString());

      // set some attribute on the back end.
      this.AddOrRemovePlotModeTransdformationIfNeeded();

      // Applied default drawing ICS attributes for both math and series based.
      this.ApplyDefaultDrawingSeriesAttributes();
    }
  }

  /// <summary>
  /// A Drawing which also has a corollary series.
  /// </summary>
  public abstract class SeriesDrawingSeries : DrawingSeries {
    public static string PrimaryColorOptionId = "SupportsSeriesLineOptions";

    private ICS_Series _parentSeries;

    public SeriesDrawingData GetSeriesDrawingData() {
      return this.DrawingData as SeriesDrawingData;
    }

    public ICS_Series ParentSeries {
      get {
        return _parentSeries;
      }
      set {
        // Null is refused so that code reading the parent after add can rely on it.
        if (value == null) {
          throw new ArgumentNullException("value", "ParentSeries cannot be set to null.");
        }

        _parentSeries = value;
      }
    }

    public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)  {
      // This is mimicking previous behavior, but I'm not convinced it's correct.
      // I think that we should have other hooks to customize the request building.
    }

    public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)  {
      // This is mimicking previous behavior, but I'm not convinced it's correct.
    }

    /// <summary>
    /// Series-based tools don't need a primary data source - they piggyback onto the
    /// primary data source for their ParentSeries. So they would break if we let them
    /// request a primary data source, and all the machinery built after that point
    /// falls apart.
    /// </summary>
    protected override System.Collections.Generic.IDictionary<string, ICS_Data> GetDrawStyleRoleMap() {
      // Empty map, so no primary data source is ever deduced for these tools.
      return new Dictionary<string, ICS_Data>();
    }

    protected override void ApplyFdsChartDependentAttributes() {
      this.SeriesBasedPostAdd();
      // Frequency follows the parent after the series-specific step. ParentSeries must be set
      // before the series is added, since it is read here and cannot be null once set.
      this.Frequency = this.ParentSeries.Frequency;
    }

    protected virtual void SeriesBasedPostAdd() {}

    public override void SetSeriesAutoColorIndex(int seriesColorNumber) {
      // The colour number is applied to the base and to the options first, and then everything is
      // pushed to the chart.
      Contract.Requires(seriesColorNumber >= 0);

      this.SetSeriesColorNumberCore(seriesColorNumber);

      // I need the options that were just reconfigured to persist in memory long enough to apply them. Thus the temporary list.
      var options = new List<ConfigurationOption>(DrawingData.GetConfigurationOptions());
      this.ApplyConfigurationOptionsAttributesToFdsChart(options);
    }

    private void SetSeriesColorNumberCore(int seriesColorNumber) {
      base.SetSeriesAutoColorIndex(seriesColorNumber);

      var configurationOptions = new List<ConfigurationOption>();
      // Replacement options are gathered first and applied after the loop, so the option sequence
      // of DrawingData is never changed while it is being enumerated.
      foreach (ConfigurationOption colorSettings in DrawingData.GetConfigurationOptions()) {
        if(colorSettings.ValueType == ConfigurationOptionType.OptionalSeriesLineOptions) {
          var requiredValue = ConfigurationOption.TranslateOptionOrThrow<OptionalSeriesLineOptionsInfo>(colorSettings);
          if (requiredValue == null) {
            throw new InvalidOperationException(colorSettings.Descriptor.Id + " has a Value Type incompatible with its Value.");
          }
          OptionalSeriesLineOptionsInfo lineOptions = requiredValue.Value;

          // The series number is combined with the existing line colour, so only the colour source
          // changes and the other line settings are kept.
          var newColor = SeriesColorInfo.CreateSeriesNumber(seriesColorNumber, lineOptions.LineColor);
          OptionalSeriesLineOptionsInfo newOptions = lineOptions.With(lineColor: newColor);

          configurationOptions.Add(requiredValue.With(newOptions));
        }
        else if (colorSettings.ValueType == ConfigurationOptionType.RequiredSeriesLineOptions) {
          var requiredValue = ConfigurationOption.TranslateOptionOrThrow<SeriesLineOptionsInfo>(colorSettings);
          if (requiredValue == null) {
            throw new InvalidOperationException(colorSettings.Descriptor.Id + " has a Value Type incompatible with its Value.");
          }
          SeriesLineOptionsInfo lineOptions = requiredValue.Value;

          var newColor = SeriesColorInfo.CreateSeriesNumber(seriesColorNumber, lineOptions.LineColor);
          SeriesLineOptionsInfo newOptions = lineOptions.With(lineColor: newColor);

          configurationOptions.Add(requiredValue.With(newOptions));
        }
        else if (colorSettings.ValueType == ConfigurationOptionType.StandardDeviationBandsLineOptions) {
          // no auto disappearing bands for you. have a nice day.
          var requiredValue = ConfigurationOption.TranslateOptionOrThrow<StandardDeviationBandsLineOptionsInfo>(colorSettings);
          if (requiredValue == null) {
            throw new InvalidOperationException(colorSettings.Descriptor.Id + " has a Value Type incompatible with its Value.");
          }
          StandardDeviationBandsLineOptionsInfo stdDevBandsColor = requiredValue.Value;

          // Each of the three deviation bands is recoloured from its own current colour but with
          // the same series number.
          var newColorBands1 = SeriesColorInfo.CreateSeriesNumber(seriesColorNumber, stdDevBandsColor.FirstDeviationLineOptions.LineColor);
          var newColorBands2 = SeriesColorInfo.CreateSeriesNumber(seriesColorNumber, stdDevBandsColor.SecondDeviationLineOptions.LineColor);
          var newColorBands3 = SeriesColorInfo.CreateSeriesNumber(seriesColorNumber, stdDevBandsColor.ThirdDeviationLineOptions.LineColor);

          var newLineOptions = stdDevBandsColor.With(
            firstDeviation: stdDevBandsColor.FirstDeviationLineOptions.With(lineColor: newColorBands1),
            secondDeviation: stdDevBandsColor.SecondDeviationLineOptions.With(lineColor: newColorBands2),
            thirdDeviation: stdDevBandsColor.ThirdDeviationLineOptions.With(lineColor: newColorBands3)
            );

          configurationOptions.Add(requiredValue.With(newLineOptions));
        }
      }

      // Option types other than the three line-option kinds are left as they are.
      foreach (ConfigurationOption configurationOption in configurationOptions) {
        this.DrawingData.ApplyConfigurationOption(configurationOption);
      }
    }

    /// <summary>
    /// Nothing here :)
    /// </summary>
    internal override void EnsureActivatedDataAreOnFdsChartAndUpdated() {}

    protected SeriesDrawingSeries(ICS_State state, BaseDrawingData drawingData, ICS_Series parentSeries, IcsDrawStyle drawStyle)
      : this(state, drawingData, DataGroupTransitionScaffolding.CreateEmptyDataGroupDoNotUse(), string.Empty, drawingData.Name, null, string.Empty, drawStyle, parentSeries.XAxis) {
      ParentSeries = parentSeries;
    }

    protected SeriesDrawingSeries(
      ICS_State state, BaseDrawingData drawingData, IDataGroup dataGroup,
        string seriesId, string seriesName, IList<string> attrs, string label, IcsDrawStyle drawStyle, IXAxis xAxis)
        : base(state, drawingData, dataGroup, seriesId, seriesName, attrs, label, drawStyle, xAxis) {
      Contract.Requires(seriesName != null);

      this.DrawingData.Name = seriesName;
    }

    protected override System.Collections.Generic.HashSet<string> CustomAttributeBlacklist() {
      // SeriesNumber from stored extra attributes is not re-applied, so the stored pair cannot
      // replace the number set through SetSeriesAutoColorIndex.
      return new HashSet<string> { FdsChartConstants.SeriesNumber };
    }
  }
}
