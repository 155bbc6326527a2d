/*
 * Holds styleset text that arrives either by XML deserialization or from local workstation files;
 * the Torvozo protocol passes ApplyWorkstationFileResponse the file contents keyed by file name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
    [XmlRoot]
    public class FetchStylesetDocumentResponse : IcsServiceResponse, IWorkstationFileServiceResponse
    {
        #region Properties

        /// <summary>
        /// Represents the styleset file.
        /// </summary>
        [XmlElement]
        public string StylesetContent { get; set; }
        #endregion

        #region IWorkstationFileServiceResponse Members

        /// <inheritdoc/>
        public bool ApplyWorkstationFileResponse(IDictionary<string, string> responses)
        {
            // Exactly one file is expected, matching the single name FetchStylesetDocumentRequest
            // yields; its contents become StylesetContent.
            if (responses.Count == 1)
            {
                StylesetContent = responses.Values.First();
                return true;
            }

            // Zero or several files return false, so the protocol falls back to querying the
            // service.
            return false;
        }
        #endregion
    }
}
