using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// Index is a non-nullable int, so a missing attribute reads as 0.
	/// </summary>
	public class BenchmarkItemElement
	{
		#region Public properties

		/// <summary>
		/// Gets or sets the type of the benchmark.
		/// </summary>
		/// <value>
		/// The type of the benchmark.
		/// </value>
		[XmlAttribute("Type")]
		public string BenchmarkType { get; set; }

		[XmlAttribute("Value")]
		public string BenchmarkValue { get; set; }

		[XmlAttribute("Index")]
		public int Index { get; set; }

		#endregion
	}
}
