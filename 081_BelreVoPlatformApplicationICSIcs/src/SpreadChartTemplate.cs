using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using Linq = System.Linq;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of a Spread-type chart
  /// </summary>
  public class SpreadChartTemplate : ChartTemplate
  {
    internal SpreadChartTemplate(FdsChartTemplateElement xmlElement)
      : base(xmlElement)
    { }

    public SpreadChartTemplate()
      : this(new FdsChartTemplateElement())
    { }

    /// <summary>
    /// Hides the base Clone so callers get the derived type; the cast relies on base.Clone keeping
    /// the runtime type.
    /// </summary>
    public new SpreadChartTemplate Clone() { return (SpreadChartTemplate)base.Clone(); }

    /// <summary>
    /// The SpreadOption property of the chart.
    /// </summary>
    public string SpreadOption
    {
      get { return XmlElement.ChartSpreadOption.Value; }
      // Throws if the ChartSpreadOption element is absent.
      set { XmlElement.ChartSpreadOption.Value = value; }
    }


    /// <summary>
    /// The Relative property of the chart.
    /// </summary>
    public Benchmark Relative
    {
      get { return new Benchmark(XmlElement.FdsVariables.BenchmarkTicker); }
      set
      {
        // Null clears the benchmark element; this uses the same BenchmarkTicker storage as the
        // price chart.
        if (value == null)
          XmlElement.FdsVariables.BenchmarkTicker = null;
        else
          XmlElement.FdsVariables.BenchmarkTicker = value.XmlElement;
      }
    }

  }
}
