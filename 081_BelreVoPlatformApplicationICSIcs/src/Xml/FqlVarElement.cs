using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
    /// <summary>
    /// FQL API: Describes the specification of FQL data fields
    /// </summary>
	public class FqlVarElement
	{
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
		/// Gets or sets the POINTER.
		/// </summary>
		/// <value>
		/// The value.
		/// </value>
		[XmlText]
		public string Value { get; set; }
		
		#endregion
	}
}
