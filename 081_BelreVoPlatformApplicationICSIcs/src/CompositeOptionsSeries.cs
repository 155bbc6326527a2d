namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  using Xml;

  /// <summary>
  /// Information about a single series in composite options.
  /// </summary>
  public class CompositeOptionsSeries : IcsObject<CompositeOptionsSeriesElement>
  {
    /// <summary>
    /// Gets or sets the series name
    /// </summary>
    public string Name
    {
      // Each value is stored as its raw string; nothing checks or parses it here.
      get { return XmlElement.Name; }
      set { XmlElement.Name = value; }
    }

    /// <summary>
    /// Gets or sets a string providing the composite weightings.
    /// </summary>
    public string CompositeWeightings
    {
      // The weightings string is passed through unchanged; its format is not checked here.
      get { return XmlElement.CompositeWeightings; }
      set { XmlElement.CompositeWeightings = value; }
    }

    /// <summary>
    /// Gets or sets a string providing advanced composite returns options.
    /// </summary>
    public string CompositeReturns
    {
      get { return XmlElement.CompositeReturns; }
      set { XmlElement.CompositeReturns = value; }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CompositeOptionsSeries"/> class.
    /// </summary>
    internal CompositeOptionsSeries(CompositeOptionsSeriesElement xmlElement)
      : base(xmlElement)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CompositeOptionsSeries"/> class.
    /// </summary>
    public CompositeOptionsSeries()
      : this(new CompositeOptionsSeriesElement())
    {
    }
  }
}
