using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// Content is the element's text, so the serializer writes it as mixed content alongside a
	/// PreFetch child.
	/// </summary>
	public class FdsPropertyElement
	{
		#region Private declarations

		private PreFetchElement preFetch;

		#endregion

		#region Public properties

		/// <summary>
		/// Gets or sets the property value.
		/// </summary>
		/// <value>
		/// The property value.
		/// </value>
		[XmlText]
		public string Content { get; set; }

		/// <summary>
		/// PerFetch element which would evaluate the FQL query
		/// </summary>
		[XmlElement("PreFetch")]
		public PreFetchElement PreFetch
		{
			// PreFetch has no lazy default, so it stays null and is left out when absent; every
			// caller must check it for null.
			get { return preFetch; }
			set { preFetch = value; }
		}

		#endregion
	}
}
