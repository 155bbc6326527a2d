/*
 * Holds one XString value written as a SyncMode child element.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class IcsSyncModeElement
	{
		#region Public properties

		[XmlElement("SyncMode")]
		public XString Value { get; set; }

		#endregion
	}
}
