using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Indicates whether a Ticker is an 'active' stock in the chart or not. This property works on Price Charts only.
  /// </summary>
  public class PrimaryTicker : IcsObject<PrimaryTickerElement>
  {

    /// <summary>
    /// Sets the Ticker
    /// </summary>
    public string Ticker {
      // Reads and writes go straight to the element.
      get { return XmlElement.Ticker; }
      set { XmlElement.Ticker = value; }
    }


    /// <summary>
    /// Sets the Active
    /// </summary>
    public bool IsActive {
      // Whether the ticker is active in a price chart.
      get { return XmlElement.IsActive; }
      set { XmlElement.IsActive = value; }
    }

    /// <summary>
    /// Internal constructor
    /// </summary>
    internal PrimaryTicker(PrimaryTickerElement XmlElement)
      : base(XmlElement)
    { }


    /// <summary>
    /// Creates a new instance of the PrimaryTicker class, containing an empty XmlElement
    /// </summary>
    public PrimaryTicker()
      : this(new PrimaryTickerElement())
    { }

  }
}
