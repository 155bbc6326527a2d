/*
 * Maps the variables section: version info, benchmark ticker and comparison tickers as single
 * children, plus primary tickers and variables as wrapped lists. The three single children are
 * created on first read and kept, so they always appear in serialized output. The two lists read
 * as empty arrays while unset.
 */
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class FdsVariablesElement
	{
		#region Private declarations

		private VersionInfoElement versionInfo;
		private BenchmarkTickerElement benchmarkTicker;
		private CompareToTickersElement compareToTickers;
		private PrimaryTickerElement[] primaryTickers;
		private FdsVariableElement[] values;

		#endregion

		#region Public properties

		[XmlElement("VersionInfo")]
		public VersionInfoElement VersionInfo
		{
			get { return versionInfo ?? (versionInfo = new VersionInfoElement()); }
			set { versionInfo = value; }
		}

		[XmlElement("BenchmarkTicker")]
		public BenchmarkTickerElement BenchmarkTicker
		{
			get { return benchmarkTicker ?? (benchmarkTicker = new BenchmarkTickerElement()); }
			set { benchmarkTicker = value; }
		}

		[XmlElement("CompareToTickers")]
		public CompareToTickersElement CompareToTickers
		{
			get { return compareToTickers ?? (compareToTickers = new CompareToTickersElement()); }
			set { compareToTickers = value; }
		}

		// ReSharper disable once InconsistentNaming
		[XmlArrayItem("PrimaryTicker"), XmlArray("PrimaryTickers")]
		public PrimaryTickerElement[] PrimaryTickers
		{
			// The items sit inside a PrimaryTickers wrapper, one PrimaryTicker element each; the
			// Variables list below uses Var items inside Variables.
			get { return primaryTickers ?? new PrimaryTickerElement[0]; }
			set { primaryTickers = value; }
		}

		/// <summary>
		/// FDS variables
		/// </summary>
		[XmlArrayItem("Var"), XmlArray("Variables")]
		public FdsVariableElement[] Values
		{
			get { return values ?? new FdsVariableElement[0]; }
			set { values = value; }
		}

		#endregion
	}
}
