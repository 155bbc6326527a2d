/*
 * Deserialization target for the FetchBenchmarkMenuResponse root; MenuJson keeps the MenuJson
 * child element as an unparsed string.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
    [XmlRoot("FetchBenchmarkMenuResponse")]
    public class FetchBenchmarkMenuResponse : IcsServiceResponse
    {
        #region Constants

        private const string RootElementName = "FetchBenchmarkMenuResponse";
        private const string MenuJsonXmlElementName = "MenuJson";
        #endregion

        #region Properties

        /// <summary>
        /// The element name comes from the constant, so renaming the property leaves the XML
        /// binding unchanged.
        /// </summary>
        [XmlElement(MenuJsonXmlElementName)]
        public string MenuJson
        {
            get; set;
        }
        #endregion
    }
}
