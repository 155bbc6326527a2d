using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// A series carries properties, attributes, app attributes and a children block; unset arrays
	/// come back empty and are not stored.
	/// </summary>
	public class FdsSeriesElement
	{
		#region Private declarations

		private XString[] properties;
		private XString[] attributes;
		private XString[] appAttributes;
		private ChildrenElement children;

		#endregion

		#region Public properties

		/// <summary>
		/// Gets or sets the id.
		/// </summary>
		/// <value>
		/// The id.
		/// </value>
		[XmlAttribute("ID")]
		public string Id { get; set; }

		[XmlAttribute("Ticker")]
		public string Ticker { get; set; }

		/// <summary>
		/// Properties here are plain XString values, while chart-level FDSProperties use
		/// FdsPropertyElement with PreFetch.
		/// </summary>
		[XmlArray("FDSProperties"), XmlArrayItem("Property")]
		public XString[] Properties
		{
			get { return properties ?? new XString[0]; }
			set { properties = value; }
		}

		[XmlArray("FDSAttributes"), XmlArrayItem("Attr")]
		public XString[] Attributes
		{
			get { return attributes ?? new XString[0]; }
			set { attributes = value; }
		}

		// ReSharper disable once InconsistentNaming
		[XmlArrayItem("Attr"), XmlArray("FDSAppAttributes")]
		public XString[] AppAttributes
		{
			get { return appAttributes ?? new XString[0]; }
			set { appAttributes = value; }
		}

		/// <summary>
		/// Gets or sets the FDS series children object.
		/// </summary>
		/// <value>
		/// The children.
		/// </value>
		[XmlElement("FDSChildren")]
		public ChildrenElement Children
		{
			// Reading Children creates an empty FDSChildren element.
			get { return children ?? (children = new ChildrenElement()); }
			set { children = value; }
		}

		#endregion
	}
}
