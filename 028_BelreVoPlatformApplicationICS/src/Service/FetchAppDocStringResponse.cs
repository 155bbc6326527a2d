/*
 * XML reply to FetchAppDocString. The fetched string sits in a Value element next to the base
 * status and message.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
    [XmlRoot("FetchAppDocStringResponse")]
    public class FetchAppDocStringResponse : IcsServiceResponse
    {
        private const string RootElementName = "FetchAppDocStringResponse";
        private const string SettingsXmlElementName = "Value";

        [XmlElement(SettingsXmlElementName)]
        public string Value { set; get; }
    }
}
