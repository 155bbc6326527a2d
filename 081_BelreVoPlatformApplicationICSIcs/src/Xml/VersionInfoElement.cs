/*
 * Maps version info as three XString child elements for the major, minor and revision numbers.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class VersionInfoElement
	{
		#region Public properties

		/// <summary>
		/// Each element declares its own namespace, so input elements in another namespace will not
		/// be matched.
		/// </summary>
		[XmlElement("VersionMajorNumber", Namespace = "http://xml.charts.example/schema/active-template/version-info/20030317/")]
		public XString Major { get; set; }

		[XmlElement("VersionMinorNumber", Namespace = "http://xml.charts.example/schema/active-template/version-info/20030317/")]
		public XString Minor { get; set; }

		[XmlElement("VersionRevisionNumber", Namespace = "http://xml.charts.example/schema/active-template/version-info/20030317/")]
		public XString Revision { get; set; }

		#endregion
	}
}
