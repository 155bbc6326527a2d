/*
 * Wraps a SeriesAttributeElement as a name and value pair, passing reads and writes of both
 * straight to the element without conversion or defaults.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of the SeriesAttribute element in the AlvatecChartTemplate XML 
  /// </summary>
  public class SeriesAttribute : IcsObject<SeriesAttributeElement>
  {
    public string Name
    {
      get
      {
        return XmlElement.Name;
      }
      set
      {
        XmlElement.Name = value;
      }
    }

    public string Value
    {
      get
      {
        return XmlElement.Value;
      }
      set
      {
        XmlElement.Value = value;
      }
    }

    /// <summary>
    /// Wraps an element from an existing tree, while the public constructor starts from a new empty
    /// element.
    /// </summary>
    internal SeriesAttribute(SeriesAttributeElement seriesAttributeElement) : base(seriesAttributeElement) { }

    public SeriesAttribute() : this(new SeriesAttributeElement()) { }


  }
}
