namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  using System.Collections.Generic;
  using System.Linq;
  using Core;
  using General;
  using Xml;

  /// <summary>
  /// Represents a serializable CompOverride, which is dictates the styling for a single composite or
  /// correlation series.
  /// </summary>
  public class CompOverride : IcsObject<OverrideInfoElement>
  {
    /// <summary>
    /// Gets or sets the Comparison order number.
    /// </summary>
    public int CompNum
    {
      get { return XmlElement.InfoOrderNum; }
      set { XmlElement.InfoOrderNum = value; }
    }

    /// <summary>
    /// Gets or sets a value indicating whether this instance is default.
    /// </summary>
    public bool IsDefault
    {
      get { return XmlElement.IsDefault; }
      set { XmlElement.IsDefault = value; }
    }

    /// <summary>
    /// Gets or sets the currency.
    /// </summary>
    public string Currency
    {
      get { return XmlElement.Currency; }
      set { XmlElement.Currency = value; }
    }

    /// <summary>
    /// Gets or sets the frequency
    /// </summary>
    public string Frequency
    {
      get
      {
        return XmlElement.Frequency;
      }

      set
      {
        XmlElement.Frequency = value;
      }
    }

    /// <summary>
    /// Gets or sets the draw style.
    /// </summary>
    public string DrawStyle
    {
      get { return XmlElement.DrawStyle; }
      set { XmlElement.DrawStyle = value; }
    }

    /// <summary>
    /// Gets or sets the axis that the series was placed on
    /// </summary>
    public AxisType Axis
    {
      // An axis text with no matching enum description throws FormatException rather than falling
      // back to a default.
      get { return GetAxisEnum(XmlElement.Axis); }
      set { XmlElement.Axis = value.GetDescription(); }
    }

    /// <summary>
    /// Gets or sets type of end of line label to use
    /// </summary>
    public EndOfLineLabelsType EndOfLineLabels
    {
      // A missing or unrecognised label mode reads as AlwaysExpanded, unlike the chart-level mode,
      // which falls back to Disabled.
      get { return XmlElement.EndOfLineLabels.ParseEndOfLineLabels().GetValueOrDefault(EndOfLineLabelsType.LatestValue); }
      set { XmlElement.EndOfLineLabels = value.GetAttribute<XMLNameAttribute>().Name; }
    }

    /// <summary>
    /// Gets or sets the indicator attributes configured for the series.
    /// </summary>
    public IEnumerable<SeriesAttribute> SeriesAttributes
    {
      get
      {
        // Unlike the lists in Annotation, a missing list reads as null, so callers must check
        // before enumerating.
        return XmlElement.Attributes == null ? null : XmlElement.Attributes.Select(
          e => new SeriesAttribute(e));
      }

      set
      {
        XmlElement.Attributes = IcsObject<SeriesAttributeElement>.Unwrap(value);
      }
    }

    /// <summary>
    /// Gets or sets the indicators configured for the series.
    /// </summary>
    public IEnumerable<Annotation> Annotations
    {
      get
      {
        // Reads as null, not empty, when no annotations are stored.
        return XmlElement.Annotations == null ? null : XmlElement.Annotations.Select(
          e => new Annotation(e));
      }

      set
      {
        XmlElement.Annotations = IcsObject<AnnotationElement>.Unwrap(value);
      }
    }

    /// <summary>
    /// Gets or sets the drawing tools configured for the series.
    /// </summary>
    public IEnumerable<string> DrawingTools
    {
      get
      {
        // The stored array is returned as is, null included, so callers must check for null.
        return XmlElement.DrawingTools == null ? null : XmlElement.DrawingTools;
      }

      set
      {
        // Throws on null; there is no way to clear the stored list through this setter.
        XmlElement.DrawingTools = value.ToArray();
      }
    }

    private static AxisType GetAxisEnum(string axis)
    {
      AxisType axisType;
      if (typeof(AxisType).TryGetEnumFromDescription(axis, out axisType))
      {
        return axisType;
      }

      throw new System.FormatException("Invalid enum description");
    }

    internal CompOverride(OverrideInfoElement overrideInfoElement)
      : base(overrideInfoElement)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CompOverride"/> class.
    /// </summary>
    public CompOverride()
      : this(new OverrideInfoElement())
    {
    }
  }
}
