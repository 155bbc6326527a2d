using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using System;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of a Price-type chart
  /// </summary>
  public class PriceChartTemplate : ChartTemplate
  {

    internal PriceChartTemplate(AlvatecChartTemplateElement xmlElement)
      : base(xmlElement)
    { }

    public PriceChartTemplate()
      : this(new AlvatecChartTemplateElement())
    { }

    /// <summary>
    /// Hides the base Clone so callers get the derived type; the cast relies on base.Clone keeping
    /// the runtime type.
    /// </summary>
    public new PriceChartTemplate Clone() { return (PriceChartTemplate)base.Clone(); }


    [Obsolete("This is deprecated. Please use the Per plot DataModeInfo.")]
    public string ChartMode
    {
      // Throws if the ChartMode element is absent.
      get { return XmlElement.ChartMode.Value; }
      set { XmlElement.ChartMode.Value = value; }
    }

    [Obsolete("This is deprecated. Please use the Per plot RelativeBenchmark.")]
    public Benchmark Benchmark
    {
      // Always returns a wrapper, even when BenchmarkTicker is null.
      get { return new Benchmark(XmlElement.AlvatecVariables.BenchmarkTicker); }
      set
      {
        // Null clears the benchmark element instead of dereferencing the value.
        if (value == null)
          XmlElement.AlvatecVariables.BenchmarkTicker = null;
        else
          XmlElement.AlvatecVariables.BenchmarkTicker = value.XmlElement;
      }
    }

    /// <summary>
    /// The CompareToTickers property of the chart.
    /// </summary>
    public CompareToTickers CompareToTickers
    {
      get { return new CompareToTickers(XmlElement.AlvatecVariables.CompareToTickers); }
      // A null value throws here; there is no null check as in Benchmark.
      set { XmlElement.AlvatecVariables.CompareToTickers = value.XmlElement; }
    }


  }
}
