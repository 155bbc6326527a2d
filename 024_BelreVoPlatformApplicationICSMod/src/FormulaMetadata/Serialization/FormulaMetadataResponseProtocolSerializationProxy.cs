/*
 * Defines the JSON shapes that the formula metadata protocol serializes. One is a per-formula
 * record holding the parsed descriptor, the plot-mode flag and both rewritten formulas. The other
 * is a wrapper that lists those records with a version string.
 */
using System.Collections.Generic;

using Newtonsoft.Json;

using BelreVo.Platform.Application.ICS.Model.FormulaMetadata;

namespace BelreVo.Platform.Application.ICS.Model.FormulaMetadata.Serialization
{
    /// <summary>
    /// Opt-in serialization means only members marked with JsonProperty reach the JSON.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class FormulaMetadataResponseProtocolSerializationProxy
    {
        [JsonProperty(PropertyName = "FormulaDescriptor")]
        public FormulaDescriptorSerializationProxy FormulaDescriptor
        {
            get;set;
        }
        [JsonProperty(PropertyName = "BaseFormulaContainsPlotMode")]
        public bool BaseFormulaContainsPlotMode
        {
            get;set;
        }
        [JsonProperty(PropertyName = "TranformedFormula")]
        public string TranformedFormula
        {
            get;set;
        }

        [JsonProperty(PropertyName = "RelativeBaseFormula")]
        public string RelativeBaseFormula
        {
            get;set;
        }
    }
    [JsonObject(MemberSerialization.OptIn)]
    public class FormulasMetadataResponseProtocolSerializationProxy
    {
        [JsonProperty(PropertyName = "Formulas")]
        public List<FormulaMetadataResponseProtocolSerializationProxy> Formulas
        {
            get;set;
        }
        /// <summary>
        /// Serialized as VERSION in capitals, unlike the property name.
        /// </summary>
        [JsonProperty(PropertyName = "VERSION")]
        public string Version
        {
            get;set;
        }
    }
}
