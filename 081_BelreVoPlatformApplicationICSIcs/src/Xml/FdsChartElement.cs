/*
 * Serializable root of a chart script: Action and Version text elements, two attribute lists, a
 * property list, and repeated series, plot and data entries. Serialized on its own, it takes its
 * name and namespace from XmlRoot; nested under FdsScriptElement, the same name and namespace come
 * from that property's XmlElement. Every collection getter returns an empty array instead of null,
 * so readers need no null checks.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// FDS Chart script (Query 2.0)
	/// </summary>
	[Serializable, XmlRoot("FDSChart", Namespace = "http://xml.charts.example/chart")]
	public class FdsChartElement
	{
		#region Private declarations

		private XString[] fdsAttributes;
		private XString[] fdsAppAttributes;
		private FdsPropertyElement[] fdsProperties;
		private FdsSeriesElement[] series;
		private FdsPlotElement[] plots;
		private FdsDataElement[] data;

		#endregion

		#region Public properties
		
		[XmlElement("Action")]
		public string Action { get; set; }

		[XmlElement("Version")]
		public string Version { get; set; }

		/// <summary>
		/// FDS chart level attributes
		/// </summary>
		[XmlArray("FDSAttributes"), XmlArrayItem("Attr")]
		public XString[] FdsAttributes
		{
			// XmlArray with XmlArrayItem nests the items as Attr elements inside one FDSAttributes
			// wrapper, unlike Series, Plots and Data, whose items repeat directly under the chart.
			get { return fdsAttributes ?? new XString[0]; }
			set { fdsAttributes = value; }
		}

		/// <summary>
		/// FDS Application chart level attributes
		/// </summary>
		// ReSharper disable once InconsistentNaming
		[XmlArray("FDSAppAttributes"), XmlArrayItem("Attr")]
		public XString[] FdsAppAttributes
		{
			get { return fdsAppAttributes ?? new XString[0]; }
			set { fdsAppAttributes = value; }
		}

		[XmlArrayItem("Property"), XmlArray("FDSProperties")]
		public FdsPropertyElement[] FdsProperties
		{
			get { return fdsProperties ?? new FdsPropertyElement[0]; }
			set { fdsProperties = value; }
		}

		[XmlElement("FDSSeries")]
		public FdsSeriesElement[] Series
		{
			get { return series ?? new FdsSeriesElement[0]; }
			set { series = value; }
		}

		[XmlElement("FDSPlot")]
		public FdsPlotElement[] Plots
		{
			get { return plots ?? new FdsPlotElement[0]; }
			set { plots = value; }
		}

		[XmlElement("FDSData")]
		public FdsDataElement[] Data
		{
			get { return data ?? new FdsDataElement[0]; }
			set { data = value; }
		}

		#endregion
	}
}
