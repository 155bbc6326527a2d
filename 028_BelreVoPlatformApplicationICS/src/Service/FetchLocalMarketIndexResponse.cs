/*
 * Deserialization target for the FetchLocalMarketIndexResponse root; the LocalMarketIndexJson
 * child is kept as an unparsed JSON string.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
    [XmlRoot("FetchLocalMarketIndexResponse")]
    public class FetchLocalMarketIndexResponse : IcsServiceResponse
    {
        #region Constants

        private const string RootElementName = "FetchLocalMarketIndexResponse";
        private const string LMIJsonXmlElementName = "LocalMarketIndexJson";
        #endregion

        #region Properties

        /// <summary>
        /// Binding uses the constant element name, so it must match what the service writes.
        /// </summary>
        [XmlElement(LMIJsonXmlElementName)]
        public string LocalMarketIndexJson
        {
            get; set;
        }
        #endregion
    }
}
