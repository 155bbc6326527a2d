using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// Benchmark for comparison
	/// </summary>
	public class BenchmarkElement
	{
		#region Public properties

		/// <summary>
		/// Gets or sets the current value.
		/// </summary>
		/// <value>
		/// The current value.
		/// </value>
		[XmlElement("Current")]
		public XString CurentValue { get; set; }

		#endregion
	}
}
