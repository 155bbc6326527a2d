/*
 * Maps one comparison entry: a Type attribute and the Ticker elements written directly beneath it.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class CompareToTickerElement
	{
		#region Private declarations

		private XString[] tickers;

		#endregion

		#region Public properties

		/// <summary>
		/// Type of comparison.
		/// </summary>
		[XmlAttribute("Type")]
		public string Type { get; set; }

		[XmlElement("Ticker")]
		public XString[] Tickers
		{
			// Null reads as an empty array, so callers can loop without a null check.
			get { return tickers ?? new XString[0]; }
			set { tickers = value; }
		}

		#endregion
	}
}
