/*
 * Deserialization target for the FetchBenchmarksResponse root (plural), exposing the
 * BenchmarksJson element as the raw string BenchmarkJson.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
    [XmlRoot("FetchBenchmarksResponse")]
    public class FetchBenchmarkResponse : IcsServiceResponse
    {
        #region Constants

        private const string RootElementName = "FetchBenchmarksResponse";
        private const string BenchmarkJsonXmlElementName = "BenchmarksJson";
        #endregion

        #region Properties

        /// <summary>
        /// Property and element names differ by one letter; the attribute keeps the XML name
        /// BenchmarksJson.
        /// </summary>
        [XmlElement(BenchmarkJsonXmlElementName)]
        public string BenchmarkJson
        {
            get; set;
        }
        #endregion
    }
}
