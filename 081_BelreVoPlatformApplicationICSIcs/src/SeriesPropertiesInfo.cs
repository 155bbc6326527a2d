/*
 * Groups a series' statistic settings by wrapping the ALVATECStats, Correlation and RSquared
 * children of a SeriesPropertiesInfoElement. Each getter wraps the current child anew on every
 * call, and each setter replaces that child with the element held by the given wrapper.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  public class SeriesPropertiesInfo : IcsObject<SeriesPropertiesInfoElement>
  {
    internal SeriesPropertiesInfo(SeriesPropertiesInfoElement spie)
                           :base(spie)
    {

    }

    public SeriesPropertiesInfo() : this(new SeriesPropertiesInfoElement())
    {
    }


    public AlvatecStatsPropertyInfo AlvatecStatsPropertyInfo
    {
      get 
      {
        return new AlvatecStatsPropertyInfo(XmlElement.ALVATECStats);
      }
      set {
        XmlElement.ALVATECStats = value.XmlElement;
      }
    }

    public CorrelationPropertyInfo CorrelationPropertyInfo
    {
      get
      {
        return new CorrelationPropertyInfo(XmlElement.Correlation);
      }
      set
      {
        XmlElement.Correlation = value.XmlElement;
      }
    }

    /// <summary>
    /// RSquared reuses CorrelationPropertyInfo, so both children share one wrapper type.
    /// </summary>
    public CorrelationPropertyInfo RSquaredPropertyInfo
    {
      get
      {
        return new CorrelationPropertyInfo(XmlElement.RSquared);
      }
      set
      {
        XmlElement.RSquared = value.XmlElement;
      }
    }
  }
}
