/*
 * Exposes a plot's data mode settings (mode selection, index value type, date, value and custom
 * ticker, and relative value type and ticker) as properties that read and write a wrapped
 * PlotDataModeInfoElement directly. Reads use null-conditional access, so a missing element yields
 * null, or NA.Val for IndexValue.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using BelreVo.Platform.Application.ICS.Utilities;


namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  public class PlotDataModeInfo : IcsObject<Xml.PlotDataModeInfoElement>
  {
    public string DataModeSelection
    {
      set
      {
        XmlElement.DataModeSelection = value;
      }

      get
      {
        return XmlElement?.DataModeSelection;
      }
    }

    public string IndexValueType
    {
      set
      {
        XmlElement.IndexValueType = value;
      }

      get
      {
        return XmlElement?.IndexValueType;
      }
    }

    public string IndexDate
    {
      set
      {
        XmlElement.IndexDate = value;
      }

      get
      {
        return XmlElement?.IndexDate;
      }
    }

    public double IndexValue
    {
      set
      {
        XmlElement.IndexValue = value;
      }

      get
      {
        // When the lifted read gives null, as when no element is attached, NA.Val is returned in
        // place of a number, so callers must check for NA.Val rather than null.
        return XmlElement?.IndexValue ?? NA.Val;
      }
    }

    public string IndexCustomTicker
    {
      set
      {
        XmlElement.IndexCustomTicker = value;
      }

      get
      {
        return XmlElement?.IndexCustomTicker;
      }
    }

    public string RelativeValueType
    {
      set
      {
        XmlElement.RelativeValueType = value;
      }

      get
      {
        return XmlElement?.RelativeValueType;
      }
    }

    public string RelativeCustomTicker
    {
      set
      {
        XmlElement.RelativeCustomTicker = value;
      }

      get
      {
        return XmlElement?.RelativeCustomTicker;
      }
    }

    /// <summary>
    /// This constructor is public, so callers can wrap an element they already hold.
    /// </summary>
    public PlotDataModeInfo(PlotDataModeInfoElement plotDataModeInfoElement) : base(plotDataModeInfoElement) { }

    public PlotDataModeInfo() : this(new PlotDataModeInfoElement()) { }

  }
}
