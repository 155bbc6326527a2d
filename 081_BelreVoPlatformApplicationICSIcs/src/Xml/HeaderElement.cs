using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// Holds only the author; when Author is null the serializer leaves the Author element out.
	/// </summary>
	public class HeaderElement
	{
		#region Public properties

		/// <summary>
		/// Gets or sets the author.
		/// </summary>
		/// <value>
		/// The author.
		/// </value>
		[XmlElement("Author")]
		public XString Author { get; set; }

		#endregion
	}
}
