using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;


namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of the IcsPlots element in the AlvatecChartTemplate XML tree
  /// </summary>
  public class IcsPlots : IcsObject<IcsPlotsElement>
  {


    /// <summary>
    /// The IcsPlot elements contained within the IcsPlots element
    /// </summary>
    public IEnumerable<IcsPlot> Plots
    {
      // Null entries in the stored list are skipped, and each read wraps the elements in new
      // IcsPlot objects, so two reads do not return the same instances.
      get { return XmlElement.Values
                             .Where(e => e != null)
                             .Select(e => new IcsPlot(e)); }
      // Assigning replaces the whole stored list with the unwrapped elements of the given plots.
      set { XmlElement.Values = IcsObject<IcsPlotElement>.Unwrap(value); }
    }


    /// <summary>
    /// Internal constructor
    /// </summary>
    internal IcsPlots(IcsPlotsElement XmlElement)
      : base(XmlElement)
    { }


    /// <summary>
    /// Creates a new instance of the IcsPlots class, containing an empty XmlElement
    /// </summary>
    public IcsPlots()
      : this(new IcsPlotsElement())
    { }

  }
}
