namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using Newtonsoft.Json;

    /// <summary>
    /// Data Item definition object. Aggregates FQL/RT/Intraday definition details.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class DataItemDefinition : IDataItemDefinition, IEquatable<DataItemDefinition>
    {
        /// <summary>
        /// With opt-in serialization, only members marked JsonProperty are written. The technical
        /// parameters are never serialized and are rebuilt from the constructor argument on read.
        /// </summary>
        [JsonProperty("DataItemId")]
        private readonly string _dataItemId;
        /// <summary>
        /// Every constructor sets this to DataItemDefinition.
        /// </summary>
        [JsonProperty("DataItemDefinitionType"), JsonConverter(typeof(EnumTypeDescriptionJsonConverter<DataItemDefinitionType>))]
        private readonly DataItemDefinitionType _definitionType;
        [JsonProperty("FqlDataItem")]
        private readonly FqlDataItemDefinitions _fqlDataItem;
        /// <summary>
        /// These two are public readonly fields, unlike the other parts, which are exposed through
        /// properties.
        /// </summary>
        [JsonProperty("RealTimeDataItem")]
        public readonly RealTimeDataItemDefinitions RealTimeDataItem;
        [JsonProperty("IntradayDataItem")]
        public readonly IntradayDataItemDefinitions IntradayDataItem;
        [JsonProperty("Types")]
        private readonly DataTypes _types;
        [JsonProperty("NeedsTicker")]
        private readonly bool _needsTicker;
        [JsonProperty("SupportsFiscalFrequencies")]
        private readonly bool _supportsFiscalFrequencies;
        [JsonProperty("SupportsAllTicksMode")] 
        private readonly bool _supportsAllTicksMode;
        private TechnicalParametersDefinition _technicalParameters;

        /// <summary>
        /// Gets the data item id.
        /// </summary>
        public string DataItemId { get { return this._dataItemId; } }

        /// <summary>
        /// Gets the data item definition type
        /// </summary>
        public DataItemDefinitionType DefinitionType { get { return this._definitionType; } }

        /// <summary>
        /// Gets the data item definition fql part
        /// </summary>
        public FqlDataItemDefinitions FqlDataItem { get { return this._fqlDataItem; } }

        /// <summary>
        /// Gets the data types
        /// </summary>
        public DataTypes Types { get { return this._types; } }
        
        /// <summary>
        /// Gets whether or not this data item needs ticker and scope specification.
        /// </summary>
        public bool NeedsTicker { get { return this._needsTicker; } }

        /// <summary>
        /// Gets whether or not this data item needs fiscal year and frequency specification.
        /// </summary>
        public bool SupportsFiscalFrequencies { get { return this._supportsFiscalFrequencies; } }

        /// <summary>
        /// Gets whether or not this data item supports all ticks mode.
        /// </summary>
        public bool SupportsAllTicksMode { get { return this._supportsAllTicksMode; } }

        /// <summary>
        /// Gets the technical parameters enumerated these are items like "BollingerBandNumberOfStandardDeviation" that appear after the main
        /// payload in legacy ICS AST objects. These are derived from metadata.
        /// </summary>
        public TechnicalParametersDefinition TechnicalParameters { get { return this._technicalParameters; } }

        /// <summary>
        /// Initializes a new instance of the <see cref="DataItemDefinition"/> class.
        /// </summary>
        /// <param name="dataItemId">the data item id.</param>
        /// <param name="fqlDataItem">the fql part.</param>
        /// <param name="realTimeDataItem">the rt part.</param>
        /// <param name="intradayDataItem">The intraday part.</param>
        /// <param name="types">the data types.</param>
        /// <param name="needsTicker">whether or not this data item needs ticker</param>
        /// <param name="supportsFiscalFrequencies">whetheror not this data item supports FY &amp; Frequency</param>
        /// <param name="supportsAllTicksMode">whether or not this data item supports ALL TICKS.</param>
        public DataItemDefinition(
            string dataItemId, 
            FqlDataItemDefinitions fqlDataItem,
            RealTimeDataItemDefinitions realTimeDataItem,
            IntradayDataItemDefinitions intradayDataItem, 
            DataTypes types,
            bool needsTicker,
            bool supportsFiscalFrequencies = false,
            bool supportsAllTicksMode = true,
            IEnumerable<string> technicalParameters = null)
        {
            // These checks throw ArgumentException or ArgumentNullException only when the Code
            // Contracts rewriter is applied to the build.
            if (String.IsNullOrEmpty(dataItemId)) throw new ArgumentException();
            if (fqlDataItem == null) throw new ArgumentNullException();
            if (realTimeDataItem == null) throw new ArgumentNullException();
            if (intradayDataItem == null) throw new ArgumentNullException();
            if (types == null) throw new ArgumentNullException();
            
            this._definitionType = DataItemDefinitionType.DataItemDefinition;
            this._dataItemId = dataItemId;
            this._fqlDataItem = fqlDataItem;
            this.RealTimeDataItem = realTimeDataItem;
            this.IntradayDataItem = intradayDataItem;
            this._types = types;
            this._needsTicker = needsTicker;
            this._supportsFiscalFrequencies = supportsFiscalFrequencies;
            this._supportsAllTicksMode = supportsAllTicksMode;
            // A null list becomes TechnicalParametersDefinition.Empty, so TechnicalParameters is
            // never null and Equals and GetHashCode can call it safely.
            this._technicalParameters = technicalParameters == null ? TechnicalParametersDefinition.Empty : new TechnicalParametersDefinition(technicalParameters);
        }

        /// <summary>
        /// Json Data Item Definition Ctor.
        /// </summary>
        /// <param name="dataItemId">the data item id.</param>
        /// <param name="fqlDataItem">the fql part.</param>
        /// <param name="realTimeDataItem">the rt part.</param>
        /// <param name="types">the data types.</param>
        /// <param name="needsTicker">whether or not this data item needs ticker</param>
        /// <param name="supportsFiscalFrequencies">whetheror not this data item supports FY &amp; Frequency</param>
        /// <param name="supportsAllTicksMode">whether or not this data item supports ALL TICKS.</param>
        [JsonConstructor]
        private DataItemDefinition(
            string dataItemId,
            FqlDataItemDefinitions fqlDataItem,
            RealTimeDataItemDefinitions realTimeDataItem,
            DataTypes types,
            bool needsTicker,
            bool supportsFiscalFrequencies = false,
            bool? supportsAllTicksMode = true,
            IEnumerable<string> technicalParameters = null)
            : this(dataItemId, fqlDataItem, realTimeDataItem, IntradayDataItemDefinitions.Empty, types, needsTicker, supportsFiscalFrequencies, supportsAllTicksMode ?? true, technicalParameters)
        {
        }

        /// <summary>
        /// Gets a value indicating whether this data item definition has valid FQL.
        /// </summary>
        public bool IsFqlValid { get { return FqlDataItem.IsValid; } }

        /// <summary>
        /// Gets a value indicating whether this data item definition has valid RT.
        /// </summary>
        public bool IsRealTimeValid { get { return RealTimeDataItem.IsValid; } }

        /// <summary>
        /// Gets a value indicating whether this data item definition has valid Intraday definition.
        /// </summary>
        public bool IsIntradayValid { get { return IntradayDataItem.IsValid; } }

        /// <summary>
        /// Default data item definition.
        /// </summary>
        public static readonly DataItemDefinition Default = new DataItemDefinition(
            dataItemId: "Default",
            fqlDataItem: FqlDataItemDefinitions.NoopFqlDataItemDefinitions,
            realTimeDataItem: RealTimeDataItemDefinitions.Empty,
            types: new DataTypes(DataType.None, DataType.None),
            needsTicker: true,
            supportsFiscalFrequencies: false,
            supportsAllTicksMode: true);
        
        /// <summary>
        /// Gets all data item definitions if not empty. Currently there is only one.
        /// Provided for symmetry with
        /// <see cref="DataItemDefinition" />
        /// .
        /// </summary>
        /// <returns>Enumeration of all not empty data item definitions.</returns>
        public IEnumerable<DataItemDefinition> GetAllDataItemDefinitions()
        {
            return new DataItemDefinition[] {this};
        }

        /// <summary>
        /// Compares this instance with another object.
        /// </summary>
        /// <param name="obj">object to compare</param>
        /// <returns>true if the object is an equal data item definition.</returns>
        public override bool Equals(Object obj)
        {
            // Any object that is not a DataItemDefinition becomes null through the cast and
            // compares unequal.
            return this.Equals(obj as DataItemDefinition);
        }

        /// <summary>
        /// Is equatable for logic
        /// </summary>
        /// <param name="other">other object to compare.</param>
        /// <returns>equals if properties are right.</returns>
        public bool Equals(DataItemDefinition other)
        {
            // This must stay a call to the overloaded ==, which goes through Object.Equals and
            // checks references first; a null argument gives false and does not recurse.
            if (other == null)
            {
                return false;
            }
            // The parts are compared with their own == operators. Where a part type does not
            // overload ==, it is compared by reference. DefinitionType is not included.
            return this.DataItemId            == other.DataItemId
                   && this.FqlDataItem        == other.FqlDataItem 
                   && this.RealTimeDataItem   == other.RealTimeDataItem
                   && this.IntradayDataItem   == other.IntradayDataItem
                   && this.Types              == other.Types
                   && this.NeedsTicker        == other.NeedsTicker
                   && this.SupportsFiscalFrequencies == other.SupportsFiscalFrequencies
                   && this.SupportsAllTicksMode == other.SupportsAllTicksMode
                   && this.TechnicalParameters == other.TechnicalParameters;
        }

        /// <summary>
        /// Generates hashcode for all the parts of this. This is used to dictionary objects and should
        /// be consistent at any time.
        /// </summary>
        /// <returns>hashcode.</returns>
        public override int GetHashCode()
        {
            // best effort, most unique reads first, we need this comparison to be
            // fast, so we'll prioritize the reading this way.  
            return (
                    ((
                         ((
                             ((
                                 ((this.DataItemId.GetHashCode() * 17
                                     ^ this.FqlDataItem.GetHashCode()) * 17
                                    ^ this.RealTimeDataItem.GetHashCode())
                                 * 17
                                 ^ this.IntradayDataItem.GetHashCode()) *
                              17
                              ^ this.Types.GetHashCode()) *
                             17
                             ^ this.NeedsTicker.GetHashCode())
                         * 17
                         ^ this.SupportsFiscalFrequencies.GetHashCode()) *
                        17
                        ^ this.SupportsAllTicksMode.GetHashCode()) * 17
                    ^ this.TechnicalParameters.GetHashCode()));
        }

        /// <summary>
        /// Equatable operator for readibility in code.
        /// </summary>
        /// <param name="lhs">left hand expression</param>
        /// <param name="rhs">rght hand expression</param>
        /// <returns>equality</returns>
        public static bool operator ==(DataItemDefinition lhs, DataItemDefinition rhs)
        {
            // Object.Equals returns true when both are null or are the same reference. Otherwise
            // it calls lhs.Equals, which avoids recursing into this operator.
            return Object.Equals(lhs, rhs);
        }

        /// <summary>
        /// Equatable operator for readibility in code.
        /// </summary>
        /// <param name="lhs">left hand expression</param>
        /// <param name="rhs">rght hand expression</param>
        /// <returns>equality</returns>
        public static bool operator !=(DataItemDefinition lhs, DataItemDefinition rhs)
        {
            return !Object.Equals(lhs, rhs);
        }

        /// <summary>
        /// Constructs a new Data Item Definition copying the existing one with the only replaced values being ones specified for convenience.
        /// </summary>
        /// <param name="id">the data item id.</param>
        /// <param name="fqlDataItem">the fql part.</param>
        /// <param name="realTimeDataItem">the rt part.</param>
        /// <param name="intradayDataItem">the intraday part.</param>
        /// <param name="types">the data types.</param>
        /// <param name="needsTicker">whether or not this data item needs ticker</param>
        /// <param name="supportsFiscalFrequencies">whetheror not this data item supports FY &amp; Frequency</param>
        /// <param name="supportsAllTicksMode">whether or not this data item supports ALL TICKS.</param>
        public DataItemDefinition With(
            string id = null,
            FqlDataItemDefinitions fqlDataItem = null,
            RealTimeDataItemDefinitions realTimeDataItem = null,
            IntradayDataItemDefinitions intradayDataItem = null,
            DataTypes types = null,
            bool? needsTicker = null,
            bool? supportsFiscalFrequencies = null,
            bool? supportsAllTicksMode = null,
            IEnumerable<string> technicalParameters = null)
        {
            // A null argument keeps the current value, so With cannot be used to clear a part; the
            // constructor would reject a null part anyway.
            var id2 = id ?? this.DataItemId;
            var fqlDataItem2 = fqlDataItem ?? this.FqlDataItem;
            var realTimeDataItem2 = realTimeDataItem ?? this.RealTimeDataItem;
            var intradayDataItem2 = intradayDataItem ?? this.IntradayDataItem;
            var types2 = types ?? this.Types;
            var needsTicker2 = needsTicker ?? this.NeedsTicker;
            var supportsFiscalFrequencies2 = supportsFiscalFrequencies ?? this.SupportsFiscalFrequencies;
            var supportsAllTicksMode2 = supportsAllTicksMode ?? this.SupportsAllTicksMode;
            // The existing parameter names are passed again, so the copy gets a new
            // TechnicalParametersDefinition built from them.
            var technicalParameters2 = technicalParameters ?? this.TechnicalParameters.TechnicalParameters;
            return new DataItemDefinition(id2, fqlDataItem2, realTimeDataItem2, intradayDataItem2, types2, needsTicker2, supportsFiscalFrequencies2, supportsAllTicksMode2, technicalParameters2);
        }
    }
}
