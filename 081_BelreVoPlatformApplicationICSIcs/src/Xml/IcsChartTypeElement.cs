/*
 * Holds the chart type as one XString in a Type child element.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class IcsChartTypeElement
	{
		#region Public properties

		[XmlElement("Type")]
		public XString Value { get; set; }

		#endregion
	}
}
