/*
 * Holds one XString value written as a SpreadOption child element.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class ICSChartSpreadOption
	{
		#region Public properties

		[XmlElement("SpreadOption")]
		public XString Value { get; set; }

		#endregion
	}
}
