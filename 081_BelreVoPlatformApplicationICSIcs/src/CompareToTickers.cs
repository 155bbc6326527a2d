namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using Xml;

  /// <summary>
  /// Represents a container for compare to tickers, which is used for the diff generator to identify the configured benchmarks.
  /// </summary>
  public class CompareToTickers : IcsObject<CompareToTickersElement>
  {
    /// <summary>
    /// Gets or sets alist of benchmark items.
    /// </summary>
    public IEnumerable<BenchmarkItem> Benchmarks
    {
      // Null entries in the stored list are skipped, so the count read back can be smaller than
      // the number of stored items.
      get { return XmlElement.BenchmarkItems.Where(e => e != null).Select(e => new BenchmarkItem(e)); }
      // Replacing the sequence overwrites the stored benchmark items in full.
      set { XmlElement.BenchmarkItems = IcsObject<BenchmarkItemElement>.Unwrap(value); }
    }

    /// <summary>
    /// Gets or sets the list of compare to tickers in our configuration. This is deprecated in favor of the Per plot Benchmarks.
    /// </summary>
    [Obsolete("This is deprecated. Please use the Per plot Benchmarks.")]
    public IEnumerable<CompareToTicker> LegacyCompareToTicker
    {
      // Null entries are skipped here too, matching Benchmarks.
      get { return XmlElement.CompTicker.Where(e => e != null).Select(e => new CompareToTicker(e)); }
      // Overwrites the whole legacy list; kept so older templates can still be read and written.
      set { XmlElement.CompTicker = IcsObject<CompareToTickerElement>.Unwrap(value); }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CompareToTickers"/> class.
    /// </summary>
    internal CompareToTickers(CompareToTickersElement XmlElement)
      : base(XmlElement)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="CompareToTickers"/> class.
    /// </summary>
    public CompareToTickers()
      : this(new CompareToTickersElement())
    {
    }
  }
}
