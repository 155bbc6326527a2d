/*
 * Holds the CompositeOptionsSeries children as one flat repeated list.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class CompositeOptionsElement
	{
		#region Private declarations

		private CompositeOptionsSeriesElement[] _series;

		#endregion

		#region Public properties
		[XmlElement("CompositeOptionsSeries")]
		public CompositeOptionsSeriesElement[] CompositeOptionsSeries
		{
			// Unset reads as a new empty array each time; assign through the setter to keep
			// changes.
			get { return _series ?? new CompositeOptionsSeriesElement[0]; }
			set { _series = value; }
		}

		#endregion
	}
}
