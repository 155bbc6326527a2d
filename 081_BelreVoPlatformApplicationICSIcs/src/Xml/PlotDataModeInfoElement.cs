/*
 * Maps data mode settings as attributes: a mode selection plus index and relative settings with
 * value types and custom tickers.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class PlotDataModeInfoElement
	{
		#region Public properties

		[XmlAttribute("DataModeSelection")]
		public string DataModeSelection { get; set; }

		[XmlAttribute("IndexValueType")]
		public string IndexValueType { get; set; }

		[XmlAttribute("IndexDate")]
		public string IndexDate { get; set; }

		/// <summary>
		/// This is the only non-string member: a missing attribute reads as 0, and the serializer
		/// writes it even when it is 0.
		/// </summary>
		[XmlAttribute("IndexValue")]
		public double IndexValue { get; set; }

		[XmlAttribute("IndexCustomTicker")]
		public string IndexCustomTicker { get; set; }

		[XmlAttribute("RelativeValueType")]
		public string RelativeValueType { get; set; }

		[XmlAttribute("RelativeCustomTicker")]
		public string RelativeCustomTicker { get; set; }

		#endregion
	}
}
