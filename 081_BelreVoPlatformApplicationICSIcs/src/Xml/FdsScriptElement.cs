/*
 * Holds one FDSChart element inside the script section.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class FdsScriptElement
	{
		#region Private declarations

		private FdsChartElement fdsChart;

		#endregion

		#region Public properties

		/// <summary>
		/// Uses the same namespace as FdsChartElement's XmlRoot, so the nested and standalone
		/// element share one qualified name.
		/// </summary>
		[XmlElement("FDSChart", Namespace = "http://xml.charts.example/chart")]
		public FdsChartElement FdsChart
		{
			get { return fdsChart ?? (fdsChart = new FdsChartElement()); }
			set { fdsChart = value; }
		}

		#endregion
	}
}
