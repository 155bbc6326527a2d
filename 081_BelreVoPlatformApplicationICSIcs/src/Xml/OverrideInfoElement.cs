using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// InfoIdx and IsDefault are value types, so they are always written, and read as 0 or false
	/// when missing.
	/// </summary>
	public class OverrideInfoElement
	{
		#region Private declarations

		private SeriesAttributeElement[] _attributes;
		private AnnotationElement[] annotations;
        private string[] _drawingTools;

		#endregion

		#region Public properties

		/// <summary>
		/// Gets or sets the info ordernum.
		/// </summary>
		/// <value>
		/// The info ordernum.
		/// </value>
		[XmlAttribute("InfoIdx")]
		public int InfoOrderNum { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether this instance is default.
		/// </summary>
		/// <value>
		///  <c>true</c> if this instance is default; otherwise, <c>false</c>.
		/// </value>
		[XmlAttribute("IsDefault")]
		public bool IsDefault { get; set; }

		/// <summary>
		/// Gets or sets the series currency.
		/// </summary>
		/// <value>
		/// The currency.
		/// </value>
		[XmlAttribute("Currency")]
		public string Currency { get; set; }

		/// <summary>
		/// Gets or sets the frequency.
		/// </summary>
		/// <value>
		/// The frequency.
		/// </value>
		[XmlAttribute("Freq")]
		public string Frequency { get; set; }

        /// <summary>
		/// Gets or sets the drawing style.
		/// </summary>
		/// <value>
		/// The style.
		/// </value>
		[XmlAttribute("DrawStyle")]
		public string DrawStyle { get; set; }

		/// <summary>
		/// Gets or sets the axis.
		/// </summary>
		/// <value>
		/// The axis.
		/// </value>
		[XmlAttribute("Axis")]
		public string Axis { get; set; }

		/// <summary>
		/// Gets or sets the end of line labels mode.
		/// </summary>
		/// <value>
		/// The end of line labels mode.
		/// </value>
		[XmlAttribute("EndOfLineLabels")]
		public string EndOfLineLabels { get; set; }

		/// <summary>
		/// Gets or sets the attributes.
		/// </summary>
		/// <value>
		/// The attributes.
		/// </value>
		[XmlElement("Attribute")]
		public SeriesAttributeElement[] Attributes
		{
			// Attribute, Annotation and DrawingTools items repeat unwrapped under OverrideInfo;
			// when unset, empty arrays are returned and not stored.
			get { return _attributes ?? new SeriesAttributeElement[0]; }
			set { _attributes = value; }
		}

		/// <summary>
		/// Gets the annotations.
		/// </summary>
		[XmlElement("Annotation")]
		public AnnotationElement[] Annotations
		{
			get { return annotations ?? new AnnotationElement[0]; }
			set { annotations = value; }
		}

		[XmlElement("DrawingTools")]
		public string[] DrawingTools
		{
			get { return _drawingTools ?? new string[0]; }
			set { _drawingTools = value; }
		}

		#endregion
	}
}
