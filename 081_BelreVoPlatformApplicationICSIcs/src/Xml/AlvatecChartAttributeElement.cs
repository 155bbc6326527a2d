/*
 * The XML serialization shape of one key and value pair, with both kept as attributes.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class AlvatecChartAttributeElement
	{
		#region Public properties

		[XmlAttribute("Key")]
		public string Key { get; set; }

		[XmlAttribute("Value")]
		public string Value { get; set; }

		#endregion
	}
}
