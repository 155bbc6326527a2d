using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of a chart Series
  /// </summary>
  public class Series : IcsObject<FdsSeriesElement>
  {


    /// <summary>
    /// The name (ID) of this Series
    /// </summary>
    public string Name { get { return XmlElement.Id ?? "";} }


    /// <summary>
    /// The ticker of this Series
    /// </summary>
    public string Ticker { get { return XmlElement.Ticker; } set { XmlElement.Ticker = value; } }


    /// <summary>
    /// "Attributes"-type properties for this Series
    /// </summary>
    public IEnumerable<string> Attributes { get { return XmlElement.Attributes.ToStrings(); } set { XmlElement.Attributes = value.ToXStrings(); } }


    /// <summary>
    /// "AppAttributes"-type properties for this Series
    /// </summary>
    public IEnumerable<string> AppAttributes { get { return XmlElement.AppAttributes.ToStrings(); } set { XmlElement.AppAttributes = value.ToXStrings(); } }


    /// <summary>
    /// "Properties"-type properties for this Series
    /// </summary>
    public IEnumerable<string> Properties { get { return XmlElement.Properties.ToStrings(); } set { XmlElement.Properties = value.ToXStrings(); } }


    /// <summary>
    /// A string containing the IDs of the children of the Series, in their order in the Series' XML structure
    /// </summary>
    public IList<string> ChildIds
    {
      // A fresh List is built on each read, so editing it does not change the XML; assign it back
      // to store the change.
      get
      {
        if (XmlElement.Children == null)
        {
          // Null when the series has no Children element.
          return null;
        }
        return XmlElement.Children.ChildIDs.ToStrings().ToList();
      }
      // The setter assumes Children exists and throws when it is null.
      set { XmlElement.Children.ChildIDs = value.ToXStrings(); }
    }


    /// <summary>
    /// The ForEaches contained within this Series
    /// </summary>
    public IEnumerable<ForEach> ForEaches
    {
      get
      {
        // Null means there is no Children element, while an empty list means Children exists with
        // no ForEach entries.
        if (XmlElement.Children != null)
        {
          if (XmlElement.Children.ForEach != null)
          {
            return XmlElement.Children.ForEach.Select(e => new ForEach(e));
          }
          else
          {
            return new List<ForEach>();
          }
        }
        else
          return null;

      }
      // This setter also needs Children to be present.
      set { XmlElement.Children.ForEach = IcsObject<ForEachElement>.Unwrap(value); }
    }


    /// <summary>
    /// Internal constructor
    /// </summary>
    internal Series(FdsSeriesElement XmlElement)
      : base(XmlElement)
    { }


    /// <summary>
    /// Creates a new instance of the Series class, containing an empty XmlElement
    /// </summary>
    public Series()
      : this(new FdsSeriesElement())
    { }

  }



}
