namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  using Xml;

  /// <summary>
  /// A drawstyle manager is an object that stores the drawstyle and other information about a series
  /// that an annotation applies to. All annotations for a given series share a drawstyle manager.
  /// </summary>
  public class DrawStyleManager : IcsObject<DrawStyleManagerElement>
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="DrawStyleManager"/> class.
    /// </summary>
    public DrawStyleManager(DrawStyleManagerElement xmlElement)
      : base(xmlElement)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="DrawStyleManager"/> class.
    /// </summary>
    public DrawStyleManager()
      : this(new DrawStyleManagerElement())
    {
    }

    /// <summary>
    /// Serializable DrawStyle json.
    /// </summary>
    public string DrawStyleManagerJson
    {
      // The JSON is stored and returned as opaque text; nothing parses or checks it here.
      get { return XmlElement.DrawStyleManagerJson; }
      set { XmlElement.DrawStyleManagerJson = value; }
    }

    /// <summary>
    /// Gets or sets the series the drawstyle manager applies to.
    /// </summary>
    public string SeriesName
    {
      // The series name links this manager to the series whose annotations share it.
      get { return XmlElement.SeriesName; }
      set { XmlElement.SeriesName = value; }
    }
  }
}
