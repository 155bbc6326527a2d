/*
 * Describes a calculated series: an id, a transformation, string arguments and an intraday and a
 * historical input part, set once by the constructor and then read-only. The constructor gathers
 * the technical parameters of the three parts into one set. Most descriptive properties (types,
 * ticker need, fiscal and all-ticks support, FQL item) are read straight from the historical
 * part's transformed definition. The two frequency properties read fixed keys from the argument
 * dictionary, which DefaultArguments fills. Equality is by value, and With derives changed copies
 * through the same constructor.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;

using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class CalculationDataItemDefinition : IDataItemDefinition, IEquatable<CalculationDataItemDefinition>
    {
        [JsonProperty("DataItemId")]
        readonly private string _dataItemId;
        [JsonProperty("DataItemDefinitionType")]
        [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<DataItemDefinitionType>))]
        readonly private DataItemDefinitionType _definitionType;
        /// <summary>
        /// Not serialized; the constructor rebuilds it from the parts whenever an instance is
        /// created or deserialized.
        /// </summary>
        private TechnicalParametersDefinition _technicalParameters;
        [JsonProperty("Arguments")]
        [JsonConverter(typeof(DictionaryAsArrayConverter<string, string>))]
        readonly private IDictionary<string, string> _args;
        [JsonProperty("Intraday")]
        readonly public CalculationIntradayDefinition Intraday;
        [JsonProperty("Historical")]
        readonly public CalculationHistoricalDefinition Historical;
        [JsonProperty("Transformation")]
        readonly public TransformationDefinition Transformation;

        private const string HistoricalCalculationFrequencyName = "HistoricalCalculationFrequency";
        private const string IntradayCalculationFrequencyName = "IntradayCalculationFrequency";
        /// <summary>
        /// Argument value that both frequency properties turn into FrequencySetting.Blank instead
        /// of parsing it.
        /// </summary>
        private const string SeriesFrequency = "SeriesFrequency";

        /// <summary>
        /// Builds a new dictionary on every call, so a caller can change the result without
        /// affecting anyone else; both frequency keys are set to SeriesFrequency.
        /// </summary>
        public static IDictionary<string,string> DefaultArguments 
        { 
            get 
            {
                return new Dictionary<string, string>()
                    {
                        {HistoricalCalculationFrequencyName, SeriesFrequency},
                        {IntradayCalculationFrequencyName, SeriesFrequency},
                    };
            }
        }

        [JsonConstructor]
        public CalculationDataItemDefinition(
            [JsonProperty("DataItemId")]             string dataItemId,
            [JsonProperty("Transformation")]         TransformationDefinition transformation,
            [JsonProperty("Arguments")]              IEnumerable<KeyValuePair<string, string>> arguments,
            [JsonProperty("Intraday")]               CalculationIntradayDefinition intraday,
            [JsonProperty("Historical")]             CalculationHistoricalDefinition historical )
        {
            Contract.Requires(!string.IsNullOrEmpty(dataItemId));
            Contract.Requires(transformation != null);
            Contract.Requires(arguments != null);
            Contract.Requires(intraday != null);
            Contract.Requires(historical != null);

            this._definitionType = DataItemDefinitionType.CalculationDataItemDefinition;
            this._dataItemId = dataItemId;
            // Copies the arguments into a fresh dictionary; a duplicate key throws
            // ArgumentException.
            this._args = arguments.ToDictionary(x => x.Key, x => x.Value);
            this.Intraday = intraday;
            this.Historical = historical;
            this.Transformation = transformation;
            // Parameters are joined in the order intraday, transformation, historical; nothing
            // here removes repeats.
            var allTechParams = new List<string>(Intraday.TechnicalParameters.TechnicalParameters);
            allTechParams.AddRange(Transformation.TechnicalParameters.TechnicalParameters);
            allTechParams.AddRange(Historical.TechnicalParameters.TechnicalParameters);

            this._technicalParameters = new TechnicalParametersDefinition(allTechParams);
        }

        public string DataItemId { get { return _dataItemId; } }

        public DataItemDefinitionType DefinitionType { get { return _definitionType; } }

        // Type source from transformed definition. i.e. FQL data item
        public DataTypes Types { get { return this.Historical.TransformedDefinition.Types; } }

        // Indicates whether a ticker is required. Sourced from FQL daaa item
        public bool NeedsTicker { get { return this.Historical.TransformedDefinition.NeedsTicker; } }

        // Indicates whether the calculated series supports fiscal frequency
        public bool SupportsFiscalFrequencies { get { return Historical.TransformedDefinition.SupportsFiscalFrequencies; } }

        public bool SupportsAllTicksMode { get { return Historical.TransformedDefinition.SupportsAllTicksMode; } }

        // Indicates the associated FQL FDS_DataItem
        public FqlDataItemDefinitions FqlDataItem { get { return Historical.TransformedDefinition.FqlDataItem; } }

        /// <summary>
        /// Technical parameters needed in order to display this calculated series' values.
        /// For example, a formatting technical parameter might denote decimal places.
        /// </summary>
        public TechnicalParametersDefinition TechnicalParameters { get { return _technicalParameters; } }

        /// <summary>
        /// Frequency setting required by the transformation.
        /// </summary>
        public FrequencySetting HistoricalCalculationFrequency 
        { 
            get {
                // The indexer throws KeyNotFoundException when the arguments lack this key. A
                // value of "SeriesFrequency" gives FrequencySetting.Blank; any other string is
                // passed to FrequencySetting.GetOrCreate unchanged.
                var historicalFrequency = _args[HistoricalCalculationFrequencyName];
                return historicalFrequency.Equals(SeriesFrequency) 
                    ? FrequencySetting.Blank 
                    : FrequencySetting.GetOrCreate(historicalFrequency);
            } 
        }

        public FrequencySetting IntradayCalculationFrequency 
        {
            get 
            { 
                // Same key rule as the historical frequency, but a non-default string is first
                // made into an Intraday FrequencyUnit, which GetOrCreate then receives together
                // with 1.
                var intradayFrequency = _args[IntradayCalculationFrequencyName];
                return intradayFrequency.Equals(SeriesFrequency)
                    ? FrequencySetting.Blank
                    : FrequencySetting.GetOrCreate(FrequencyUnit.GetOrCreate(intradayFrequency, FrequencyType.Intraday), 1);
            } 
        }

        public bool IsFqlValid { get { return Historical.IsTransformedDefinitionValid; } }

        public bool IsRealTimeValid { get { return Historical.IsNonTransformedDefinitionValid; } }

        public bool IsIntradayValid { get { return Intraday.IsNonTransformedDefinitionValid; } }

        public IEnumerable<DataItemDefinition> GetAllDataItemDefinitions()
        {
            // Union drops definitions found in both parts, as judged by their Equals, and keeps
            // first-seen order.
            return Intraday.GetAllDataItemDefinitions().Union(this.Historical.GetAllDataItemDefinitions());
        }

        #region For Identification by Value
        public override bool Equals(object obj)
        {
            return Equals(obj as CalculationDataItemDefinition);
        }

        public bool Equals(CalculationDataItemDefinition other)
        {
            // Casting to object tests null by reference rather than through the overloaded ==. A
            // one-way Except is enough for the arguments: dictionary keys are unique, so equal
            // counts plus every pair of this found in other means the same pairs. Technical
            // parameters aren't compared, since they derive from parts that are.
            if ((object)other == null) return false;
            // Arguments are compared by their keys and values, regardless of order.
            return DataItemId == other.DataItemId &&
              Transformation.Equals(other.Transformation) &&
              _args.Count == other._args.Count &&
              !_args.Except(other._args).Any() &&
              Intraday.Equals(other.Intraday) &&
              Historical.Equals(other.Historical);
        }

        public override int GetHashCode()
        {
            // Uses only id, intraday and historical. Leaving out the transformation and arguments
            // is allowed, because objects equal under Equals still agree on these three.
            return (DataItemId.GetHashCode() * 17 ^ Intraday.GetHashCode()) * 17 ^ Historical.GetHashCode();
        }

        public static bool operator ==(CalculationDataItemDefinition lhs, CalculationDataItemDefinition rhs)
        {
            // object.Equals returns true for two nulls and false for one null, and otherwise calls
            // lhs.Equals.
            return Equals(lhs, rhs);
        }

        public static bool operator !=(CalculationDataItemDefinition lhs, CalculationDataItemDefinition rhs)
        {
            return !Equals(lhs, rhs);
        }
        #endregion

        public CalculationDataItemDefinition With(string id = null, TransformationDefinition tran = null, IEnumerable<KeyValuePair<string, string>> args = null, CalculationIntradayDefinition intraday = null, CalculationHistoricalDefinition historical = null)
        {
          // Each null argument keeps the current value. The result goes through the constructor
          // again, so the contracts and the gathering of technical parameters run anew.
          return new CalculationDataItemDefinition(id ?? this.DataItemId, tran ?? this.Transformation, args ?? this._args, intraday ?? this.Intraday, historical ?? this.Historical);
        }
    }
}
