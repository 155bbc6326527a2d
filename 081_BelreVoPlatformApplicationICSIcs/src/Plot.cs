using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using System.Collections.Generic;
using System.Linq;
namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of the chart Plot
  /// </summary>
  public class Plot : IcsObject<FdsPlotElement>
  {
    /// <summary>
    /// The name of this Plot
    /// </summary>
    public string Name { get { return  XmlElement.Id ?? ""; } set{ XmlElement.Id = value; } }


    /// <summary>
    /// "Attributes"-type properties for this Plot
    /// </summary>
    public IEnumerable<string> Attributes { get { return XmlElement.Attributes.ToStrings(); } set { XmlElement.Attributes = value.ToXStrings(); } }


    /// <summary>
    /// "AppAttributes"-type properties for this Plot
    /// </summary>
    public IEnumerable<string> AppAttributes { get { return XmlElement.AppAttributes.ToStrings(); } set { XmlElement.AppAttributes = value.ToXStrings(); } }


    /// <summary>
    /// A string containing the IDs of the children of the Plot, in their order in the Plot's XML structure
    /// </summary>
    public IEnumerable<string> ChildIds
    {
      // Null when the plot has no Children element.
      get { return (XmlElement.Children == null) ? null : XmlElement.Children.ChildIDs.ToStrings(); }
      // The setter assumes Children exists and throws when it is null.
      set { XmlElement.Children.ChildIDs = value.ToXStrings(); }
    }


    /// <summary>
    /// The ForEaches contained within this Plot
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
      // Like ChildIds, this setter needs Children to be present.
      set { XmlElement.Children.ForEach = IcsObject<ForEachElement>.Unwrap(value); }
    }


    /// <summary>
    /// Internal constructor
    /// </summary>
    internal Plot(FdsPlotElement XmlElement)
      : base(XmlElement)
    { }


    /// <summary>
    /// Creates a new instance of the Plot class, containing an empty XmlElement
    /// </summary>
    public Plot() 
      : this(new FdsPlotElement())
    {}

  }


}
