/*
 * Specialises ChartTemplate for yield-curve charts and adds typed access to only the
 * CompareToTickers child under FdsVariables. The getter wraps that child anew on each call, and
 * the setter stores the wrapper's element.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using Linq = System.Linq;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of a YieldCurve-type chart
  /// </summary>
  public class YieldCurveChartTemplate : ChartTemplate
  {

    internal YieldCurveChartTemplate(FdsChartTemplateElement xmlElement)
      : base(xmlElement)
    { }

    public YieldCurveChartTemplate()
      : this(new FdsChartTemplateElement())
    { }

    /// <summary>
    /// Casts base.Clone to the derived type so callers keep the yield-curve members.
    /// </summary>
    public new YieldCurveChartTemplate Clone() { return (YieldCurveChartTemplate)base.Clone(); }


    public CompareToTickers CompareToTickers
    {
      get { return new CompareToTickers(XmlElement.FdsVariables.CompareToTickers); }
      set { XmlElement.FdsVariables.CompareToTickers = value.XmlElement; }
    }
  }



}
