using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// Holds one data node: its ID and ticker, attribute lists, child ids, a data type and one Data
	/// payload.
	/// </summary>
	public class FdsDataElement
	{
		#region Private declarations

		private XString[] attributes;
		private XString[] childIds;
		private XString[] appAttributes;
		private DataElement data;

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

		/// <summary>
		/// Gets or sets the ticker.
		/// </summary>
		/// <value>
		/// The ticker.
		/// </value>
		[XmlAttribute("Ticker")]
		public string Ticker { get; set; }

		/// <summary>
		/// Gets or sets the FDS data attributes.
		/// </summary>
		/// <value>
		/// The data attributes.
		/// </value>
		[XmlArray("FDSAttributes"), XmlArrayItem("Attr")]
		public XString[] Attributes
		{
			get { return attributes ?? new XString[0]; }
			set { attributes = value; }
		}

		/// <summary>
		/// ChildIds are wrapped in FDSChildren here, while series and plots use a full
		/// ChildrenElement for the same element name.
		/// </summary>
		[XmlArrayItem("ChildId"), XmlArray("FDSChildren")]
		public XString[] ChildIds
		{
			get { return childIds ?? new XString[0]; }
			set { childIds = value; }
		}

		// ReSharper disable once InconsistentNaming

		[XmlArrayItem("Attr"), XmlArray("FDSAppAttributes")]
		public XString[] AppAttributes
		{
			// Attributes and app attributes share the item name Attr and differ only in their
			// wrapper elements.
			get { return appAttributes ?? new XString[0]; }
			set { appAttributes = value; }
		}

		/// <summary>
		/// Gets or sets the FDS data type.
		/// </summary>
		/// <value>
		/// The data type.
		/// </value>
		[XmlElement("DataType")]
		public XString DataType { get; set; }

		/// <summary>
		/// Gets or sets FDS data object.
		/// </summary>
		/// <value>
		/// The data.
		/// </value>
		[XmlElement("Data")]
		public DataElement Data
		{
			// Reading Data creates an empty DataElement, and that one creates an empty FQL when it
			// is read, so both get serialized.
			get { return data ?? (data = new DataElement()); }
			set { data = value; }
		}

		#endregion
	}
}
