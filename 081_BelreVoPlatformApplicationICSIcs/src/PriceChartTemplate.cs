/*
 * Specialises ChartTemplate for price charts, adding typed access to the chart mode and to the
 * benchmark and compare-to tickers under FdsVariables. Each getter builds a new wrapper around the
 * current child on every call instead of caching one.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using System;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of a Price-type chart
  /// </summary>
  public class PriceChartTemplate : ChartTemplate
  {

    internal PriceChartTemplate(FdsChartTemplateElement xmlElement)
      : base(xmlElement)
    { }

    public PriceChartTemplate()
      : this(new FdsChartTemplateElement())
    { }

    /// <summary>
    /// Hides the base Clone so callers get the derived type; the cast needs base.Clone to return a
    /// PriceChartTemplate.
    /// </summary>
    public new PriceChartTemplate Clone() { return (PriceChartTemplate)base.Clone(); }


    [Obsolete("This is deprecated. Please use the Per plot DataModeInfo.")]
    public string ChartMode
    {
      get { return XmlElement.ChartMode.Value; }
      set { XmlElement.ChartMode.Value = value; }
    }

    [Obsolete("This is deprecated. Please use the Per plot RelativeBenchmark.")]
    public Benchmark Benchmark
    {
      get { return new Benchmark(XmlElement.FdsVariables.BenchmarkTicker); }
      set
      {
        // A null Benchmark clears the child element, so value.XmlElement is never read from null.
        if (value == null)
          XmlElement.FdsVariables.BenchmarkTicker = null;
        else
          XmlElement.FdsVariables.BenchmarkTicker = value.XmlElement;
      }
    }

    /// <summary>
    /// The CompareToTickers property of the chart.
    /// </summary>
    public CompareToTickers CompareToTickers
    {
      get { return new CompareToTickers(XmlElement.FdsVariables.CompareToTickers); }
      set { XmlElement.FdsVariables.CompareToTickers = value.XmlElement; }
    }


  }
}
