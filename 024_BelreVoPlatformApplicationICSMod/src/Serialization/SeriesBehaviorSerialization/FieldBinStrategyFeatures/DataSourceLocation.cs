using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Serialization.SeriesBehaviorSerialization.FieldBinStrategyFeatures
{
    /// <summary>
    /// Location of a <see cref="Model.DataDefinition.DataItemDefinition"/>
    /// or <see cref="Model.DataDefinition.CalculationDataItemDefinition"/> 
    /// in <see cref="Model.ChartBasicObjects.Series.SeriesBehavior.DataSourceReferences"/> with respect
    /// to the <see cref="Dimensions"/>, <see cref="Components"/> and <see cref="Mode"/>
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    internal class Location : IEquatable<Location>
    {
        /// <summary>
        /// Enums are written through their description converter, so renaming a description changes
        /// the stored format and breaks loading older saved data.
        /// </summary>
        [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<Mode>))]
        [JsonProperty("Mode")]
        public readonly Mode Mode; ///< Inidcates whether the <see cref="Location"/> is in realtime or intraday mode

        [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<Dimensions>))]
        [JsonProperty("Dimension")]
        public readonly Dimensions Dimension; ///< Indates whether the <see cref="Location"/> is in the dimension X or Y

        [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<Components>))]
        [JsonProperty("Component")]
        public readonly Components Component; ///<Indicates the whether the <see cref="Location"/> is in the <see cref="Model.DataDefinition.RealTimeDataItemDefinition"/> or the <see cref="Model.DataDefinition.TimeSalesDataItemDefinition"/>
        
        /// <summary>
        /// Constructor of <see cref="Location"/> 
        /// </summary>
        /// <param name="mode"><see cref="Mode"/></param>
        /// <param name="dimension"><see cref="Dimensions"/></param>
        /// <param name="component"><see cref="Components"/></param>
        public Location(Mode mode, Dimensions dimension, Components component)
        {
            Mode = mode;
            Dimension = dimension;
            Component = component;
        }

        /// <summary>
        /// Default constructor for serialization
        /// </summary>
        [JsonConstructor]
        private Location() { }

        /// <summary>
        /// Equality and hash cover all three fields, which lets the HashSet in DataSourceLocation
        /// drop duplicate positions.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            return Equals(obj as Location);
        }

        public bool Equals(Location other)
        {
            if (other == null)
            {
                return false;
            }

            return (Dimension == other.Dimension) && (Component == other.Component) && (Mode == other.Mode);
        }

        public override int GetHashCode()
        {
            // XOR of the three enum hashes can collide for different combinations; Equals still
            // separates them, so this only affects hash spread.
            return Mode.GetHashCode() ^ Dimension.GetHashCode() ^ Component.GetHashCode();
        }
    }

    /// <summary>
    /// Locations of a given <see cref="Model.DataDefinition.DataItemDefinition"/>
    /// or  <see cref="Model.DataDefinition.CalculationDataItemDefinition"/>
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    internal class DataSourceLocation
    {
        /// <summary>
        /// Left unset by the private constructor; Json.NET fills it on load, and IsEmpty throws if
        /// the property was missing from the stored data.
        /// </summary>
        [JsonProperty("Positions")]
        public readonly HashSet<Location> Locations;

        /// <summary>
        /// Checks whether <see cref="Locations"/> is empty or not
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                return !Locations.Any();
            }
        }

        /// <summary>
        /// COnstructor
        /// </summary>
        /// <param name="locations">HashSet of <see cref="Location"/></param>
        public DataSourceLocation(HashSet<Location> locations)
        {
            Contract.Requires(locations != null);

            Locations = locations;
        }

        /// <summary>
        /// Deafult constructor for serialization purposes
        /// </summary>
        [JsonConstructor]
        private DataSourceLocation() { }
    }

    /// <summary>
    /// COllection of <see cref="DataSourceLocation"/> identified by name
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    internal class DataSourceLocationCollection
    {
        /// <summary>
        /// Stored as an array of pairs through DictionaryAsArrayConverter rather than as a JSON
        /// object.
        /// </summary>
        [JsonConverter(typeof(DictionaryAsArrayConverter<string, DataSourceLocation>))]
        [JsonProperty("DataSourcePositions")]
        public readonly IDictionary<string, DataSourceLocation> DataSourcePositions;

        /// <summary>
        /// Checks if <see cref="DataSourcePositions"/> is empty or not
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                // Like Locations, this is null when built by the serialization constructor without
                // the property in the data, and IsEmpty would then throw.
                return !DataSourcePositions.Any();
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="dataSourcePositions"> Dictionary mapping a name to <see cref="DataSourceLocation"/> </param>
        public DataSourceLocationCollection(IDictionary<string, DataSourceLocation> dataSourcePositions)
        {
            Contract.Requires(dataSourcePositions != null);

            DataSourcePositions = dataSourcePositions;
        }

        /// <summary>
        /// Defautl constructor for serialization purposes
        /// </summary>
        [JsonConstructor]
        private DataSourceLocationCollection() { }
    }
}
