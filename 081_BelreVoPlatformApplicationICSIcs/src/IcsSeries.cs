using BelreVo . Platform . Application . ICS . IcsChartTemplateLib. Xml;
using Linq = System.Linq;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of the IcsSeries element in the AlvatecChartTemplate XML tree
  /// </summary>
  public class IcsSeries : IcsObject<IcsSeriesElement>
  {

    /// <summary>
    /// The Name of the IcsSeries
    /// </summary>
    public string Name { get { return XmlElement.Name; } set { XmlElement.Name = value; } }


    /// <summary>
    /// The StartDate of the IcsSeries
    /// </summary>
    public string StartDate { get { return XmlElement.StartDate; } set { XmlElement.StartDate = value; } }


    /// <summary>
    /// The EndDate of the IcsSeries
    /// </summary>
    public string EndDate { get { return XmlElement.EndDate; } set { XmlElement.EndDate = value; } }

    /// <summary>
    /// Internal constructor
    /// </summary>
    internal IcsSeries(IcsSeriesElement XmlElement)
      : base(XmlElement)
    { }

    /// <summary>
    /// Auxilary Series info that includes the SeriesXmlModel
    /// jSON string
    /// </summary>
    public string AuxilarySeriesInfoJSON { get { return XmlElement.AuxilarySeriesInfo; } set { XmlElement.AuxilarySeriesInfo = value; } }

    /// <summary>
    /// BehaviorModel jSON string
    /// </summary>
    public string SeriesBehaviorJson { get { return XmlElement.SeriesBehaviorJson; } set { XmlElement.SeriesBehaviorJson = value; } }


    /// <summary>
    /// The data objects of this series, wrapped around the stored element.
    /// </summary>
    public IcsDatas IcsDatas
    {
      get
      {
        // A new wrapper is built on every read; changes made through it reach the shared element.
        return new IcsDatas(XmlElement.IcsDataObjects);
      }
      set
      {
        // Only the inner element is stored, so a null value throws here.
        XmlElement.IcsDataObjects = value.XmlElement;
      }
    }

    /// <summary>
    /// Creates a new instance of the IcsSeries class, containing an empty XmlElement
    /// </summary>
    public IcsSeries()
      : this(new IcsSeriesElement())
    { }

  }





}
