using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// MaxVals and MinVals are kept as strings, so nothing here parses them or checks their range.
	/// </summary>
	public class FdsVariableElement
	{
		#region Private declarations

		private XString[] current;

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

		[XmlAttribute("MaxVals")]
		public string MaxVals { get; set; }

		[XmlAttribute("MinVals")]
		public string MinVals { get; set; }

		[XmlAttribute("DataType")]
		public string DataType { get; set; }

		/// <summary>
		/// A missing ReadOnly attribute reads as false.
		/// </summary>
		[XmlAttribute("ReadOnly")]
		public bool ReadOnly { get; set; }
        
        /// <summary>
		/// Gets or sets the current value.
		/// </summary>
		/// <value>
		/// The current value.
		/// </value>
		[XmlElement("Current")]
		public XString[] CurrentValue
		{
			get { return current ?? new XString[0]; }
			set { current = value; }
		}

		#endregion
	}
}
