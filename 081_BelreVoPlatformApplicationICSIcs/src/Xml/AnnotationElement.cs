using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// The Filter attribute and the repeated Filter elements in ListFilter share a name but are
	/// stored apart.
	/// </summary>
	public class AnnotationElement
	{
		#region Private declarations

		private string[] filters;
		private string[] arguments;

		#endregion

		#region Public properties

		/// <summary>
		/// Gets or sets the annot.
		/// </summary>
		/// <value>
		/// The annot.
		/// </value>
		[XmlAttribute("Annots")]
		public string Annot { get; set; }

        /// <summary>
        /// Gets or sets the filter.
        /// </summary>
		[XmlAttribute("Filter")]
		public string Filter { get; set; }

		/// <summary>
		/// Gets or sets the color of the text.
		/// </summary>
		/// <value>
		/// The color of the text.
		/// </value>
		[XmlAttribute("TextColor")]
		public int TextColor { get; set; }

		/// <summary>
		/// Gets or sets the color of the annot.
		/// </summary>
		/// <value>
		/// The color of the annot.
		/// </value>
		[XmlAttribute("AnnotColor")]
		public int AnnotColor { get; set; }

		/// <summary>
		/// Gets or sets the size of the annot.
		/// </summary>
		/// <value>
		/// The size of the annot.
		/// </value>
		[XmlAttribute("AnnotSize")]
		public int AnnotSize { get; set; }

		/// <summary>
		/// Gets or sets the size of the text.
		/// </summary>
		/// <value>
		/// The size of the text.
		/// </value>
		[XmlAttribute("TextSize")]
		public int TextSize { get; set; }

		/// <summary>
		/// Gets or sets the type of the marker.
		/// </summary>
		/// <value>
		/// The type of the marker.
		/// </value>
		[XmlAttribute("MarkerType")]
		public int MarkerType { get; set; }

		/// <summary>
		/// Gets or sets the text.
		/// </summary>
		/// <value>
		/// The text.
		/// </value>
		[XmlAttribute("Text")]
		public string Text { get; set; }

		/// <summary>
		/// CheckBoxes is kept as a plain string and is not parsed here.
		/// </summary>
		[XmlAttribute("CheckBoxes")]
		public string CheckBoxes { get; set; }

		[XmlElement("Filter")]
		public string[] ListFilter
		{
			get { return filters ?? new string[0]; }
			set { filters = value; }
		}

		[XmlElement("Arguments")]
		public string[] Arguments
		{
			get { return arguments ?? new string[0]; }
			set { arguments = value; }
		}

		#endregion
	}
}
