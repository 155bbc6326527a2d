/*
 * The XML serialization shape of one composite series: its name, weightings and returns, each kept
 * as an attribute string.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class CompositeOptionsSeriesElement
	{
		#region Public properties

		[XmlAttribute("Name")]
		public string Name { get; set; }

		[XmlAttribute("CompositeWeightings")]
		public string CompositeWeightings { get; set; }

		[XmlAttribute("CompositeReturns")]
		public string CompositeReturns { get; set; }

		#endregion
	}
}
