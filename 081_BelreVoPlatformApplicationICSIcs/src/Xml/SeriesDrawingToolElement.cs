/*
 * The XML serialization shape of a drawing tool on a series: its name, parent, plot name, type and
 * point, each kept as an attribute string.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class SeriesDrawingToolElement
	{
		#region Public properties

		[XmlAttribute("Name")]
		public string Name { get; set; }

		[XmlAttribute("Parent")]
		public string Parent { get; set; }

		[XmlAttribute("PlotName")]
		public string PlotName { get; set; }

		[XmlAttribute("Type")]
		public string Type { get; set; }

		[XmlAttribute("Point")]
		public string Point { get; set; }

		#endregion
	}
}
