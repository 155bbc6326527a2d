/*
 * Holds one XString value written as a Mode child element.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class IcsChartEndOfLineMode
	{
		#region Public properties

		[XmlElement("Mode")]
		public XString Value { get; set; }

		#endregion
	}
}
