/*
 * Wraps two XML element types in objects whose properties read and write straight through to the
 * wrapped element, so a setter changes that element itself and no separate copy is kept.
 */
using System;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class Benchmark : IcsObject<BenchmarkTickerElement>
    {
        internal Benchmark(BenchmarkTickerElement XmlElement)
            : base(XmlElement) { }
        public Benchmark()
            : this(new BenchmarkTickerElement())
        {
        }
        public string Type
        {
            get { return this.XmlElement.Type; }
            set { this.XmlElement.Type = value; }
        }
        public string CurrentValue
        {
            // Reads and writes the value on the element's nested Benchmark child, not on the
            // ticker element itself.
            get { return this.XmlElement.Benchmark.CurentValue; }
            set { this.XmlElement.Benchmark.CurentValue = value; }
        }
    }

    public class BenchmarkItem : IcsObject<BenchmarkItemElement>
    {
        public BenchmarkItem(BenchmarkItemElement benchmarkItemElement) : base(benchmarkItemElement) { }
        public BenchmarkItem() : this(new BenchmarkItemElement())
        {
        }
        /// <summary>
        /// Each getter here returns null, or NA.Val for Index, when no element is wrapped; the
        /// setters have no such check and need an element to be present.
        /// </summary>
        public string BenchmarkType { get { return this.XmlElement == null ? null : this.XmlElement.BenchmarkType; } set { this.XmlElement.BenchmarkType = value; } }

        public string BenchmarkValue { get { return this.XmlElement == null ? null : this.XmlElement.BenchmarkValue; }  set { this.XmlElement.BenchmarkValue = value; } }

        public int Index { get { return this.XmlElement == null ? (int)NA.Val : this.XmlElement.Index; } set { this.XmlElement.Index = value; } }
    }
}
