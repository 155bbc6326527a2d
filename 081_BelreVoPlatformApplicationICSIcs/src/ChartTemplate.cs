namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Xml.Serialization;
  using Core;
  using General;
  using static General.Globals;
  using Xml;

  /// <summary>
  /// Represents a chart template that has been saved from the desktop.
  /// </summary>
  public class ChartTemplate : IcsObject<FdsChartTemplateElement>
  {
    /// <summary>
    /// Wraps an existing element without copying it, so every property change writes straight into
    /// that element's XML.
    /// </summary>
    internal ChartTemplate(FdsChartTemplateElement xmlElement)
      : base(xmlElement)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="ChartTemplate"/> class.
    /// </summary>
    public ChartTemplate()
      : this(new FdsChartTemplateElement())
    {
    }

    /// <summary>
    /// Makes a deep-copy of the chart template.
    /// </summary>
    /// <returns>An clone of the chart template.</returns>
    public new ChartTemplate Clone()
    {
      // The base clone is cast back so callers get a ChartTemplate without a cast of their own.
      return (ChartTemplate)base.Clone();
    }

    /// <summary>
    /// Gets or sets the desktop version information.
    /// </summary>
    /// <value>ie. 4.0.1.0, 5.0.0.1, etc</value>
    public VersionInfo Version
    {
      get
      {
        var versionInfo = XmlElement.FdsVariables.VersionInfo;

        // A template with no version block reads as the invalid version instead of throwing.
        if (versionInfo == null)
        {
          return VersionInfo.GetInvalidVersionInfo();
        }

        // Parts that fail to parse stay 0, so "4.x.7" reads as 4.0.7 rather than throwing.
        int major = 0, minor = 0, svn = 0;
        int.TryParse(versionInfo.Major, out major);
        int.TryParse(versionInfo.Minor, out minor);
        int.TryParse(versionInfo.Revision, out svn);

        // Version 5 is no longer supported
        if (major == 5)
        {
          // Any major 5 is read back as 4.1 with the revision kept, so 5.0.12 becomes 4.1.12;
          // saving then writes 4.1, not 5.
          major = 4;
          minor = 1;
        }

        return new VersionInfo(major, minor, svn);
      }

      set
      {
        // The setter assumes the version block exists; unlike the getter it does not guard against
        // null.
        XmlElement.FdsVariables.VersionInfo.Major = value.Major.ToString();
        XmlElement.FdsVariables.VersionInfo.Minor = value.Minor.ToString();
        XmlElement.FdsVariables.VersionInfo.Revision = value.Revision.ToString();
      }
    }

    /// <summary>
    /// Gets or sets the list of tickers that are currently loaded on the desktop.
    /// </summary>
    /// <value>The primary tickers.</value>
    public IEnumerable<PrimaryTicker> PrimaryTickers
    {
      // Each read builds fresh wrappers over the same elements, so edits to an item write through,
      // but adding to the sequence does not.
      get { return XmlElement.FdsVariables.PrimaryTickers.Select(e => new PrimaryTicker(e)); }
      // Replacing the sequence swaps the whole stored list for the unwrapped elements of the given
      // items.
      set { XmlElement.FdsVariables.PrimaryTickers = IcsObject<PrimaryTickerElement>.Unwrap(value); }
    }

    /// <summary>
    /// Gets or sets the chart type, stored as its description.
    /// </summary>
    /// <value>The chart type.</value>
    public ChartType ChartType
    {
      get
      {
        // Matching is by exact description text; unknown or missing text reads as UNKNOWN.
        ChartType chartType;
        return typeof(ChartType).TryGetEnumFromDescription((string)XmlElement.ChartType.Value, out chartType) ? chartType : ChartType.UNKNOWN;
      }

      set
      {
        XmlElement.ChartType.Value = value.GetDescription();
      }
    }

    /// <summary>
    /// Gets or sets the type of end of line labels for the expanded time frame, but also in-place if the
    /// labels fit in the chart space.
    /// </summary>
    /// <value>The type.</value>
    public EndOfLineLabelsType EndOfLineLabelMode
    {
      get
      {
        // Text that does not parse to a known mode reads as Disabled.
        var endOfLine = ((string)XmlElement.ChartEndOfLineMode.Value).ParseEndOfLineLabels();
        if (!endOfLine.HasValue)
        {
          return EndOfLineLabelsType.None;
        }

        return endOfLine.Value;
      }

      set
      {
        // The stored text is the enum member's XMLName, not its description, and must match what
        // ParseEndOfLineLabels accepts.
        XmlElement.ChartEndOfLineMode.Value = value.GetAttribute<XMLNameAttribute>().Name;
      }
    }

    /// <summary>
    /// Gets or sets the collection of Ics variables described in this template.
    /// Note that you may access and modify these directly using the IcsVariable class.
    /// </summary>
    /// <value>The ics variables.</value>
    public IEnumerable<IcsVariable> IcsVariables
    {
      get { return XmlElement.IcsVariables.Values.Select(e => new IcsVariable(e)); }
      set { XmlElement.IcsVariables.Values = IcsObject<IcsVariableElement>.Unwrap(value); }
    }

    /// <summary>
    /// Gets or sets the collection of Fds variables described in this template.
    /// Note that you may access and modify these directly using the FdsVariable class.
    /// </summary>
    /// <value>The FDS variables.</value>
    public IEnumerable<AlvatecVariable> FdsVariables
    {
      get { return XmlElement.FdsVariables.Values.Select(e => new AlvatecVariable(e)); }
      set { XmlElement.FdsVariables.Values = IcsObject<FdsVariableElement>.Unwrap(value); }
    }

    /// <summary>
    /// Gets or sets the states of all series with drawing tools on the chart in this template.
    /// </summary>
    /// <value>The drawing tools.</value>
    public IEnumerable<SeriesDrawingTool> SeriesDrawingTools
    {
      get { return XmlElement.SeriesDrawingTools.SeriesDrawingTools.Select(e => new SeriesDrawingTool(e)); }
      set { XmlElement.SeriesDrawingTools.SeriesDrawingTools = IcsObject<SeriesDrawingToolElement>.Unwrap(value); }
    }

    /// <summary>
    /// Gets or sets the sync mode.
    /// </summary>
    /// <value>The sync mode.</value>
    public string SyncMode
    {
      get { return XmlElement.SyncMode.Value; }
      set { XmlElement.SyncMode.Value = value; }
    }

    /// <summary>
    /// Gets or sets the composite options series configured for the chart. This
    /// corresponds with the Composite Options dialog.
    /// </summary>
    /// <value>The composite options.</value>
    public IEnumerable<CompositeOptionsSeries> CompositeOptions
    {
      get { return XmlElement.CompositeOptions.CompositeOptionsSeries.Select(o => new CompositeOptionsSeries(o)); }
      set { XmlElement.CompositeOptions.CompositeOptionsSeries = IcsObject<CompositeOptionsSeriesElement>.Unwrap(value); }
    }

    /// <summary>
    /// Gets or sets the serialized FDS chart document
    /// </summary>
    /// <value>The chart.</value>
    public ChartDocument Chart
    {
      // A new wrapper is built on each read, even when no chart element is stored.
      get { return new ChartDocument(XmlElement.Script.FdsChart); }

      set
      {
        if (value == null)
        {
          // Null clears the stored chart element instead of throwing on value.XmlElement.
          XmlElement.Script.FdsChart = null;
          return;
        }

        XmlElement.Script.FdsChart = value.XmlElement;
      }
    }

    /// <summary>
    /// Information about ICS specific chart options.
    /// </summary>
    public ICSChartOptions ICSChartOptions
    {
      get { return new ICSChartOptions(XmlElement.ChartOptions); }
      // Unlike Chart, a null value here throws when XmlElement is read.
      set { XmlElement.ChartOptions = value.XmlElement; }
    }

    /// <summary>
    /// Information about how series should be created.
    /// </summary>
    public SeriesPropertiesInfo SeriesPropertiesInfo
    {
      get { return new SeriesPropertiesInfo(XmlElement.SeriesPropertiesInfo); }
      set { XmlElement.SeriesPropertiesInfo = value.XmlElement; }
    }

    /// <summary>
    /// Information about the state of FDS statistics.
    /// </summary>
    public AlvatecStatsState FdsStatsState
    {
      get { return new AlvatecStatsState(XmlElement.FdsStatsState); }
      set { XmlElement.FdsStatsState = value.XmlElement; }
    }

    /// <summary>
    /// Drawstyle managers used by the Fds Annotation framework.
    /// </summary>
    public DrawStyleManagers DrawStyleManagers
    {
      get { return new DrawStyleManagers(XmlElement.DrawStyleManagers); }
      set { XmlElement.DrawStyleManagers = value.XmlElement; }
    }
  }
}
