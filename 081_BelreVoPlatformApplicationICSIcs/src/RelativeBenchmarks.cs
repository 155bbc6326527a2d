using System;

using System.Xml;
using System.Xml.Serialization;
using System.Collections.Generic;


using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using Linq = System.Linq;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Returns the RelativeBenchmarks property of the chart  
  /// </summary>
  public class RelativeBenchmarks : IcsObject<RelativeBenchmarksElement>
  {

    /// <summary>
    /// Returns the RelativeBenchmarks
    /// </summary>
    public IEnumerable<BenchmarkItem> Benchmarks
    {
      get
      {
        // Null entries are skipped; each read wraps the elements in new BenchmarkItem objects.
        return
        System.Linq.Enumerable.Select(System.Linq.Enumerable.Where(XmlElement.Values, e => e != null), e => new BenchmarkItem(e));
      }
      set
      {
        // Replaces the whole stored list.
        XmlElement.Values = IcsObject<BenchmarkItemElement>.Unwrap(value);
      }
    }

    /// <summary>
    /// Returns the SelectedIndex
    /// </summary>
    public Int32 SelectedIndex {
      // Stored unchecked; nothing here checks that it is within the range of Benchmarks.
      get { return XmlElement.SelectedIndex; }
      set { XmlElement.SelectedIndex = value; }
    }

    /// <summary>
    /// Internal constructor
    /// </summary>
    internal RelativeBenchmarks(RelativeBenchmarksElement XmlElement)
      : base(XmlElement)
    { }


    /// <summary>
    /// Creates a new instance of the RelativeBenchmarks class, containing an empty XmlElement
    /// </summary>
    public RelativeBenchmarks()
      : this(new RelativeBenchmarksElement())
    { }

  }
}
