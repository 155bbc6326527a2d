using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// Status of the ICS Service response.
    /// </summary>
    [Serializable]
    public enum IcsServiceStatus
    {
        /// <summary>
        /// Success
        /// </summary>
        [XmlEnum]
        Success,
        /// <summary>
        /// Failure
        /// </summary>
        [XmlEnum]
        Failure,
        /// <summary>
        ///  Canceled
        /// </summary>
        [XmlEnum]
        Cancel
    }
}
