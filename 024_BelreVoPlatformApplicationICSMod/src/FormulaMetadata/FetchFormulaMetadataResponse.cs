using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Model.FormulaMetadata
{
    /// <summary>
    /// IcsService Response for the FetchFormulaMetadata ics service
    /// </summary>
    [System.Serializable]
    [XmlRoot("FormulaMetadataResponse")]
    public class FetchFormulaMetadataResponse : IcsServiceResponse
    {
        /// <summary>
        /// the root element name in the XML Response
        /// </summary>
        private const string RootElementName = "FormulaMetadataResponse";
        /// <summary>
        /// The tag for the FormulaMetadata "enum" response
        /// </summary>
        private const string MetadataXmlElementName = "METADATA";
        /// <summary>
        /// the property name for the version tag in the metadata
        /// </summary>
        public const string VersionPropertyName = "VERSION";
        /// <summary>
        /// The current version of the service protocol
        /// </summary>
        public const string CurrentVersion = "2.0";


        /// <summary>
        /// This value contains the response of the version 2.0 string
        /// </summary>
        [XmlElement(MetadataXmlElementName)]
        public string Value { get; set; }
    }
}
