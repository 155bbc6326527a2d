using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// Holds a query and its data items; several DI elements repeat straight under Data in document
	/// order.
	/// </summary>
	public class DataElement
	{
		#region Private declarations

		private XString[] di;
		private FqlElement fql;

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
		/// Gets or sets query object
		/// </summary>
		[XmlElement("FQL")]
		public FqlElement Fql
		{
			// The FQL getter creates an empty query on first read.
			get { return fql ?? (fql = new FqlElement()); }
			set { fql = value; }
		}

        /// <summary>
        /// Gets or sets the data items
        /// </summary>
		[XmlElement("DI")]
		public XString[] Di
		{
			get { return di ?? new XString[0]; }
			set { di = value; }
		}

		#endregion
	}
}
