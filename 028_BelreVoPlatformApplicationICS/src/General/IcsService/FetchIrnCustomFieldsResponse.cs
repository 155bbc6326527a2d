using System;
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.General.IcsService
{
	/// <summary>
	/// This is the class for the service protocol Response message object
	/// </summary>
	[Serializable, XmlRoot(RootElementName)]
	public class FetchIrnCustomFieldsResponse : IcsServiceResponse
	{
// ReSharper disable InconsistentNaming
		private const string RootElementName = "FetchIrnCustomFieldsResponse";
		/// <summary>
		/// The name must match the service's XML element, or IrnCustomFields deserializes as null.
		/// </summary>
		private const string IrnCustomFieldsXmlElementName = "IrnCustomFields";
// ReSharper restore InconsistentNaming

		/// <summary>Gets or sets the IRN custom fields.</summary>
		[XmlElement(IrnCustomFieldsXmlElementName)]
		public string IrnCustomFields { get; set; }
	}
}
