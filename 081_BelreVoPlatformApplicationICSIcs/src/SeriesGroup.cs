using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of the SeriesGroup
  /// </summary>
  public class SeriesGroup : IcsObject<IcsSeriesGroupElement>
  {
    /// <summary>
    /// The IcsSeries contained within the SeriesGroup element
    /// </summary>
    public IEnumerable<IcsSeries> Series {
      get
      {
        // Returns an empty list instead of null when there are no members.
        return (XmlElement.SeriesGroupMembers == null) ?
               new List<IcsSeries>() :
               XmlElement.SeriesGroupMembers.Select(e => new IcsSeries(e));
      }
      set { XmlElement.SeriesGroupMembers = IcsObject<IcsSeriesElement>.Unwrap(value); }
    }

    /// <summary>
    /// The Id of the SeriesGroup
    /// </summary>
    public string Id {
      get { return XmlElement.Id ?? string.Empty; }
      // Null is stored as "", so Id never reads back as null.
      set { XmlElement.Id = value ?? string.Empty; }
    }

    /// <summary>
    /// Internal constructor
    /// </summary>
    internal SeriesGroup(IcsSeriesGroupElement XmlElement)
      : base(XmlElement)
    { }

    /// <summary>
    /// Creates a new instance of the SeriesGroup class, containing an empty XmlElement
    /// </summary>
    public SeriesGroup()
      : this(new IcsSeriesGroupElement())
    { }
  }

} // END namespace
