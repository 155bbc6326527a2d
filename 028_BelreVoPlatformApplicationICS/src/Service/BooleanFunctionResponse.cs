using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// Value is false when the element is missing from the reply.
    /// </summary>
    [Serializable]
    [XmlRoot]
    public class BooleanFunctionResponse : IcsServiceResponse
    {
        #region Properties

        /// <summary>
        /// The boolean result returned by the ICS Service.
        /// </summary>
        [XmlElement]
        public bool Value { get; set; }
        #endregion
    }
}
