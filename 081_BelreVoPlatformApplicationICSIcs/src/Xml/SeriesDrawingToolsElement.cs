/*
 * Holds the SeriesDrawingTool children as a flat repeated list; while unset, the getter returns a
 * new empty array rather than null.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class SeriesDrawingToolsElement
	{
		#region Private declarations

		private SeriesDrawingToolElement[] tools;

		#endregion

		#region Public properties

		[XmlElement("SeriesDrawingTool")]
		public SeriesDrawingToolElement[] SeriesDrawingTools
		{
			get { return tools ?? new SeriesDrawingToolElement[0]; }
			set { tools = value; }
		}

		#endregion
	}
}
