using System.Collections.Generic;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Serialization.TechnicalIndicatorsFeature
{
    /// <summary>
    /// Serialization Wrapper Class for ICS series technical indicators.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class SeriesTechnicalIndicatorsSerialization
    {
        /// <summary>
        /// Opt-in serialization means only the three attributed fields are written; the property
        /// wrappers below are never serialized.
        /// </summary>
        [JsonProperty("Name")]
        private readonly string _name;

        [JsonProperty("Type")]
        private readonly string _type;

        /// <summary>
        /// The JSON key keeps its misspelling because it is the name stored in saved charts;
        /// renaming it would stop existing files from loading these parameters.
        /// </summary>
        [JsonProperty("TechnicalParmeterManager"),JsonConverter(typeof(DictionaryAsArrayConverter<string, string>))]
        private readonly Dictionary<string, string> _technicalParameters;

        /// <summary>
        /// The get the technical Name
        /// </summary>
        public string Name
        {
            get
            {
                return _name;
            }
        }

        /// <summary>
        /// The get the technical Type
        /// </summary>
        public string Type
        {
            get
            {
                return _type;
            }
        }

        /// <summary>
        /// The get the technical Parameter
        /// </summary>
        public Dictionary<string, string> TechnicalParameters
        {
            get
            {
                return _technicalParameters;
            }
        }

        /// <summary>
        /// Used by Json.NET only; fields stay null until the serializer fills them from the JSON
        /// keys.
        /// </summary>
        [JsonConstructor]
        private SeriesTechnicalIndicatorsSerialization()
        {

        }

        /// <summary>
        /// Constructor for a class representing the technical indicator of a Ics_series object
        /// before being saved.
        /// </summary>
        /// <param name="series">ICS_Series object.</param>
        public SeriesTechnicalIndicatorsSerialization(ICS_Series series)
        {
            // The series must also have a non-null SeriesBehavior and TechnicalParametersManager,
            // or construction throws.
            Contract.Requires(series != null, "series != null");
            _name = series.Name;
            _type = series.SeriesBehavior.Id;
            _technicalParameters = series.TechnicalParametersManager.GetParameterList();
        }
    }
}
