/*
 * Holds the chart mode as one XString in a Mode child element.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class IcsChartModeElement
	{
		#region Public properties

		[XmlElement("Mode")]
		public XString Value { get; set; }

		#endregion
	}
}
