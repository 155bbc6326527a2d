/*
 * Json.NET data shapes that describe the available transformations: a list of definitions, each
 * with names, a visibility value and a list of parameter definitions. Only properties marked
 * JsonProperty are read or written, and every setter is public, so nothing here checks the values.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms
{
    [JsonObject(MemberSerialization.OptIn)]
    public class TransformationParameterDefinition
    {
        #region Public Properties

        [JsonProperty("Name")]
        public string Name { get; set; }

        [JsonProperty("FriendlyName")]
        public string FriendlyName { get; set; }

        [JsonProperty("DefaultValue")]
        public string DefaultValue { get; set; }

        /// Type of the variable. 
        [JsonProperty("Type")]
        public string Type { get; set; }

        [JsonProperty("Hidden")]
        public bool Hidden { get; set; }

        [JsonProperty("Index")]
        public int Index { get; set; }

        #endregion
    }

    [JsonObject(MemberSerialization.OptIn)]
    public class TransformationDefinition
    {
        #region Public Properties

        [JsonProperty("Name")]
        public string Name { get; set; }

        [JsonProperty("FriendlyName")]
        public string FriendlyName { get; set; }

        [JsonProperty("ShortName")]
        public string ShortName { get; set; }

        /// <summary>
        /// The JSON key must keep this exact spelling to bind JSON that uses it.
        /// </summary>
        [JsonProperty("VisiblityInTransformationList")]
        public TranformationVisiblity VisiblityInTransformationList { get; set; }

        /// <summary>
        /// This stays null when the JSON has no ParameterList key, because the property has no
        /// initialiser.
        /// </summary>
        [JsonProperty("ParameterList")]
        public List<TransformationParameterDefinition> ParameterList { get; set; }

        #endregion
    }

    [JsonObject(MemberSerialization.OptIn)]
    public class TransformationDefinitionList
    {
        #region Public Properties

        [JsonProperty("Transformations")]
        public IList<TransformationDefinition> Transformations { get; set; }

        #endregion
    }
}
