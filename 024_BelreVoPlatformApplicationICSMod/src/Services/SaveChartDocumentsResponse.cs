using System.Collections.Generic;
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    /// <summary>
    /// The element name is set explicitly because it differs from the class name.
    /// </summary>
    [System.Serializable]
    [XmlRoot("SaveChartDocumentsResponse")]
    public class SaveChartDocumentsResponse : IcsServiceResponse
    {
        /// <summary>
        /// Each repeated File element fills one entry, with one Success flag for each file saved.
        /// </summary>
        [XmlElement("File")]
        public List<File> Files { get; set; }

        /// <summary>
        /// This is necessary to define for the serialization to correctly assign a list of "File" objects
        /// from the ICS Per Service response.
        /// </summary>
        [System.Serializable]
        public class File
        {
            [XmlElement]
            public string Owner { get; set; }
            
            [XmlElement]
            public string FilePath { get; set; }

            [XmlElement]
            public string LastWriteTimeUtc { get; set; }

            [XmlElement]
            public string Message { get; set; }

            [XmlElement]
            public bool Success { get; set; }
        }
    }
}
