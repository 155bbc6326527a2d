/*
 * Deserialization target for the FetchPredefinedBenchmarkResponse root, holding the
 * PredefinedBenchmarkJson child as a raw string.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
    [XmlRoot("FetchPredefinedBenchmarkResponse")]
    public class FetchPredefinedBenchmarkResponse : IcsServiceResponse
    {
        #region Constants

        private const string RootElementName = "FetchPredefinedBenchmarkResponse";
        private const string JsonElementName = "PredefinedBenchmarkJson";
        #endregion

        #region Properties

        /// <summary>
        /// The property name matches the element name, and the attribute pins it to the constant.
        /// </summary>
        [XmlElement(JsonElementName)]
        public string PredefinedBenchmarkJson
        {
            get; set;
        }
        #endregion
    }
}
