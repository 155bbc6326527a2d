/*
 * Groups comparison data as two flat lists of repeated children, CompTicker entries and
 * CompareItem benchmark items, with neither wrapped in a container element.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class CompareToTickersElement
	{
		#region Private declarations
		
		private CompareToTickerElement[] _compareTicker;
		private BenchmarkItemElement[] _benchmarkItems;

		#endregion

		#region Public properties

		[XmlElement("CompTicker")]
		public CompareToTickerElement[] CompTicker
		{
			// Both getters return a fresh empty array while unset, never null.
			get { return _compareTicker ?? new CompareToTickerElement[0]; }
			set { _compareTicker = value; }
		}

		[XmlElement("CompareItem")]
		public BenchmarkItemElement[] BenchmarkItems
		{
			get { return _benchmarkItems ?? new BenchmarkItemElement[0]; }
			set { _benchmarkItems = value; }
		}

		#endregion
	}
}
