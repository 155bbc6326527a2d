/*
 * Holds the reply to a chartlist fetch, read by XML serialization. The chartlist comes back as a
 * JSON string, and the write time stays a string, not a parsed date.
 */
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    [System.Serializable]
    [XmlRoot]
    public class FetchChartlistDocumentResponse : IcsServiceResponse
    {
        [XmlElement]
        public string ChartlistJson { get; set; }

        [XmlElement]
        public string Owner { get; set; }

        [XmlElement]
        public string LastWriteTimeUtc { get; set; }

        [XmlElement]
        public string Description { get; set; }
    }
}
