namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  using Core;
  using General;
  using Xml;

  /// <summary>
  /// Representation of correlation series property information.
  /// </summary>
  public class CorrelationPropertyInfo : IcsObject<CorrelationSeriesPropertyInfoElement>
  {
    /// <summary>
    /// Wraps the given element directly, so changes write into that element's XML.
    /// </summary>
    internal CorrelationPropertyInfo(CorrelationSeriesPropertyInfoElement cspie)
      : base(cspie)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CorrelationPropertyInfo"/> class.
    /// </summary>
    public CorrelationPropertyInfo()
      : this(new CorrelationSeriesPropertyInfoElement())
    {
    }

    /// <summary>
    /// Gets or sets the correlation mode.
    /// </summary>
    public CorrelationModeType CorrelationMode
    {
      get
      {
        var stringVal = XmlElement.CorrelationType;

        CorrelationModeType val;
        // A missing or unknown correlation type reads as SingleTicker.
        if (!typeof(CorrelationModeType).TryGetEnumFromDescription(stringVal, out val))
        {
          return CorrelationModeType.Automatic;
        }

        return val;
      }

      set
      {
        // The value is stored as its description text, which the getter matches when reading back.
        XmlElement.CorrelationType = value.GetDescription();
      }
    }
  }
}
