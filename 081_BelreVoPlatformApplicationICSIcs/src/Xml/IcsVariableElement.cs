/*
 * Maps one series Object entry: string attributes for identity, ticker, frequency, currency,
 * display and comparison settings, repeated Annotation children and an optional CompManager child.
 * Flag-like values such as Hide or Relative are kept as raw strings, so any parsing is left to
 * callers.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class IcsVariableElement
	{
		#region Private declarations

		private AnnotationElement[] annotations;
		private CompManagerElement compManager;

		#endregion

		#region Public properties

		[XmlAttribute("ID")]
		public string Id { get; set; }

        /// <summary>
        /// obsolete (should be always 'Object')
        /// </summary>
		[XmlAttribute("Type")]
		public string Type { get; set; }

		[XmlAttribute("Freq")]
		public string Freq { get; set; }

		/// <summary>
		/// With only a message, Obsolete still lets the serializer map this as the Annots
		/// attribute; code that uses the property gets a compiler warning.
		/// </summary>
		[Obsolete("This is deprecated. Please use the Annotations section.")]
		[XmlAttribute("Annots")]
		public string Annots { get; set; }

		[XmlElement("Annotation")]
		public AnnotationElement[] Annotations
		{
			// Null reads as a fresh empty array.
			get { return annotations ?? new AnnotationElement[0]; }
			set { annotations = value; }
		}

		[XmlElement("CompManager")]
		public CompManagerElement CompManager
		{
			// There is no lazy creation here: this stays null when the XML has no CompManager, and
			// a null value is left out when serializing.
			get { return compManager; }
			set { compManager = value; }
		}

		[XmlAttribute("AutoAxis")]
		public string AutoAxis { get; set; }

		[XmlAttribute("Compare")]
		public string Compare { get; set; }

		[XmlAttribute("Index")]
		public string Index { get; set; }

		[XmlAttribute("Relative")]
		public string Relative { get; set; }

		[XmlAttribute("Hide")]
		public string Hide { get; set; }

        /// <summary>
        /// (possibility to actually create a new object which wasn't calculated while migrating)
        /// </summary>
		[XmlAttribute("NeedsTicker")]
		public string NeedsTicker { get; set; }

		[XmlAttribute("Ticker")]
		public string Ticker { get; set; }

        /// <summary>
        /// Description 
        /// </summary>
		[XmlAttribute("Description")]
		public string Description { get; set; }

		[XmlAttribute("Currency")]
		public string Currency { get; set; }

		[XmlAttribute("DefaultedCurrency")]
		public string DefaultedCurrency { get; set; }

		[XmlAttribute("EndOfLineLabelsMode")]
		public string EndOfLineLabelsMode { get; set; }

		#endregion
	}
}
