using System;
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.General.IcsService
{
	/// <summary>
	/// This is the class for the service protocol Response message object
	/// </summary>
	[Serializable, XmlRoot(RootElementName)]
	public class FetchClientMetadataResponse : IcsServiceResponse
	{
// ReSharper disable InconsistentNaming
		private const string RootElementName = "ClientMetadataResponse";
		/// <summary>
		/// These element names must match the service's XML response, or Metadata deserializes as
		/// null.
		/// </summary>
		private const string MetadataXmlElementName = "Metadata";
// ReSharper restore InconsistentNaming

		/// <summary>Gets or sets the metadata associated with a Client Request.</summary>
		[XmlElement(MetadataXmlElementName)]
		public string Metadata { get; set; }
	}
}
