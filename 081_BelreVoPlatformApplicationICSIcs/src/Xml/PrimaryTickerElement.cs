/*
 * Maps a primary ticker entry; IsActive reads as false when absent and is always written.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class PrimaryTickerElement
	{
		#region Public properties

		[XmlAttribute("Ticker")]
		public string Ticker { get; set; }

		[XmlAttribute("IsActive")]
		public bool IsActive { get; set; }

		#endregion
	}
}
