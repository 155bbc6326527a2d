/*
 * Holds the owner and last write time sent back after a chartlist save, both read from the XML
 * reply as strings.
 */
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    [System.Serializable]
    [XmlRoot]
    public class SaveChartlistDocumentResponse : IcsServiceResponse
    {
        [XmlElement]
        public string Owner { get; set; }
        
        [XmlElement]
        public string LastWriteTimeUtc { get; set; }
    }
}
