using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms.Serialization;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.FormulaMetadata
{
    /// <summary>A data contract class used to serialize data series formula descriptors</summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class FormulaDescriptorSerializationProxy
    {
        /// <summary>
        /// the fql formula this formula descriptor corresponds to
        /// </summary>
        [JsonProperty("FqlFormula")]
        private readonly string _fqlFormula;

        /// <summary>
        /// a description of transformations that operate on/with the data seires, in the order that they were stated
        /// </summary>
        [JsonProperty("SeriesTransformations")]
        private readonly SeriesTransformationsListSerializationProxy _seriesTransformations;
        /// <summary>
        /// Getter to return the fqlFormula
        /// </summary>
        public string FqlFormula => _fqlFormula;

        /// <summary>
        /// Getter to retrieve the Series Transformations List Serialization Proxy
        /// </summary>
        public SeriesTransformationsListSerializationProxy SeriesTransformations => _seriesTransformations;

        /// <summary>
        /// Used for serialization
        /// </summary>
        [JsonConstructor]
        private FormulaDescriptorSerializationProxy() {}

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="transformations">the list of series transformations</param>
        /// <param name="fqlString">the string of the fql descriptor</param>
        public FormulaDescriptorSerializationProxy(
            IReadOnlySeriesTransformationsList transformations,
            string fqlString)
        {
            // Both values are required here, but the JSON constructor path can leave either field
            // null if the JSON lacks it.
            Contract.Requires(fqlString != null);
            Contract.Requires(transformations != null);
            _fqlFormula = fqlString;
            // Transformations are converted to their own serialization proxy so they go through
            // the same JSON contract.
            _seriesTransformations = new SeriesTransformationsListSerializationProxy(transformations);
        }
    }
}
