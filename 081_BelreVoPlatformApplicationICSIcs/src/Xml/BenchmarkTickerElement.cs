/*
 * Maps a benchmark ticker: a Type attribute and one Benchmark child element.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class BenchmarkTickerElement
	{
		#region Private declarations

		private BenchmarkElement benchmark;

		#endregion

		#region Public properties

		[XmlAttribute("Type")]
		public string Type { get; set; }

		[XmlElement("Benchmark")]
		public BenchmarkElement Benchmark
		{
			// The first read creates and keeps an empty instance, so the serializer always writes
			// this child.
			get { return benchmark ?? (benchmark = new BenchmarkElement()); }
			set { benchmark = value; }
		}

		#endregion
	}
}
