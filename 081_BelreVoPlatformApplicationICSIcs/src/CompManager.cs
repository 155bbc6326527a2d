namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  using System.Collections.Generic;
  using System.Linq;
  using Xml;

  /// <summary>
  /// Represents a serializable CompManager, which contains series options for composite or correlation charts.
  /// </summary>
  public class CompManager : IcsObject<CompManagerElement>
  {
    /// <summary>
    /// Gets or sets the numbers of comps managed within this instance.
    /// </summary>
    public int NumCompsManaged
    {
      // A missing element reads as 0, but the setter still needs the element to exist.
      get { return XmlElement != null ? XmlElement.NumCompsManaged : 0; }
      set { XmlElement.NumCompsManaged = value; }
    }

    /// <summary>
    /// Gets the list of comp overrides.
    /// </summary>
    public IEnumerable<CompOverride> CompOverrides
    {
      get
      {
        // Null overrides in the stored list are skipped on read.
        return XmlElement.OverrideElements.Where(e => e != null).Select(
          e => new CompOverride(e));
      }

      set
      {
        XmlElement.OverrideElements = IcsObject<OverrideInfoElement>.Unwrap(value);
      }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CompManager"/> class.
    /// </summary>
    internal CompManager(CompManagerElement compManagerElement)
      : base(compManagerElement)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CompManager"/> class.
    /// </summary>
    public CompManager()
      : this(new CompManagerElement())
    {
    }
  }
}
