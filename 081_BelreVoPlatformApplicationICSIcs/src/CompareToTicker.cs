namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  using System;
  using System.Collections.Generic;
  using Xml;

  /// <summary>
  /// Represents a CompareToTicker configuration, which is used for the diff generator.
  /// </summary>
  [Obsolete("This is deprecated. Please use the BenchmarkItem.")]
  public class CompareToTicker : IcsObject<CompareToTickerElement>
  {
    /// <summary>
    /// Gets or sets the Benchmark for Compare Against. This takes effect when this object is part
    /// of CompareAgainst and when IsPerPlot is true.
    /// </summary>
    /// <value><c>Type</c></value>
    public string Type
    {
      get { return XmlElement.Type; }
      set { XmlElement.Type = value; }
    }

    /// <summary>
    /// Gets or sets the collection of tickers for the comparison.
    /// These tickers specified are used during the application of the CompareToTicker.
    /// </summary>
    /// <value>The tickers.</value>
    public IEnumerable<string> Tickers
    {
      // Converts the stored XML string wrappers to plain strings each time it is read.
      get { return XmlElement.Tickers.ToStrings(); }
      // Replaces the whole stored ticker list with the given strings.
      set { XmlElement.Tickers = value.ToXStrings(); }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CompareToTicker"/> class.
    /// </summary>
    internal CompareToTicker(CompareToTickerElement XmlElement)
      : base(XmlElement)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CompareToTicker"/> class.
    /// </summary>
    public CompareToTicker()
      : this(new CompareToTickerElement())
    {
    }
  }
}
