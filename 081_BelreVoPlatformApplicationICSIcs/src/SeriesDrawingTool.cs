/*
 * Wraps a SeriesDrawingToolElement and exposes its Name, Parent, PlotName, Type and Point as
 * strings. Each property reads and writes the element directly, with no parsing, validation or
 * default, so a null in the element comes back as null.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of the SeriesDrawingTool element in the AlvatecChartTemplate XML 
  /// </summary>
  public class SeriesDrawingTool : IcsObject<SeriesDrawingToolElement>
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

    public string Parent
    {
      get
      {
        return XmlElement.Parent;
      }
      set
      {
        XmlElement.Parent = value;
      }
    }

    public string PlotName
    {
      get
      {
        return XmlElement.PlotName;
      }
      set
      {
        XmlElement.PlotName = value;
      }
    }

    public string Type
    {
      get
      {
        return XmlElement.Type;
      }
      set
      {
        XmlElement.Type = value;
      }
    }

    /// <summary>
    /// Point is held as one string, and this property does not interpret any format inside it.
    /// </summary>
    public string Point
    {
      get
      {
        return XmlElement.Point;
      }
      set
      {
        XmlElement.Point = value;
      }
    }

    /// <summary>
    /// Wraps an element that already exists, while the parameterless constructor builds a new
    /// SeriesDrawingToolElement instead.
    /// </summary>
    internal SeriesDrawingTool(SeriesDrawingToolElement XmlElement) : base(XmlElement) { }

    public SeriesDrawingTool() : this(new SeriesDrawingToolElement()) { }


  }
}
