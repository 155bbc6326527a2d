using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{ 
    /// <summary>
    /// Response class for the FetchStartupPayload function
    /// </summary>
    [Serializable]
    [XmlRoot]
    public class FetchStartupPayloadResponse : IcsServiceResponse
    {
        #region Properties 

        /// <summary>
        /// Json string.
        /// </summary>
        [XmlElement]
        public string PayloadJson { get; set; }
        #endregion
    }
}
