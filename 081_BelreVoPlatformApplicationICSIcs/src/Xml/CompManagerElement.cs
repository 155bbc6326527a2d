/*
 * Maps a component manager: a NumCompsManaged count attribute and repeated OverrideInfo children.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class CompManagerElement
	{
		#region Private declarations

		private OverrideInfoElement[] _overrideInfoElements;

		#endregion

		#region Public properties

		[XmlAttribute("NumCompsManaged")]
		public int NumCompsManaged { get; set; }

		[XmlElement("OverrideInfo")]
		public OverrideInfoElement[] OverrideElements
		{
			// A null list reads as a new empty array each time, so writes into that returned array
			// are not kept.
			get { return _overrideInfoElements ?? new OverrideInfoElement[0]; }
			set { _overrideInfoElements = value; }
		}

		#endregion
	}
}
