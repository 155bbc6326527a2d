/*
 * Holds a keyed set of untransformed data item definitions for the intraday and historical
 * calculation parts, copied into a private dictionary that Json.NET writes as an array. Derived
 * classes build their equality and hashing on BaseEquals and GetBaseHashCode, which compare
 * entries by key and value in any order.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.Core.Serialization.Json;

using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    [JsonObject(MemberSerialization.OptIn)]
    public abstract class CalculationBaseDefinition
    {
        [JsonProperty("NonTransformedDefinitions")]
        [JsonConverter(typeof(DictionaryAsArrayConverter<string, DefinitionInfo>))]
        private readonly IDictionary<string, DefinitionInfo> _nonTransformedDefinitions;
        public IEnumerable<KeyValuePair<string, DefinitionInfo>> NonTransformedDefinitions { get{ return this._nonTransformedDefinitions; } }

        protected CalculationBaseDefinition(IEnumerable<KeyValuePair<string, DefinitionInfo>> nonTransformedDefinitions)
		{
            Contract.Requires(nonTransformedDefinitions != null);

            // ToDictionary copies the sequence, so later changes to the caller's collection don't
            // reach this object; a repeated key throws ArgumentException here.
            _nonTransformedDefinitions = nonTransformedDefinitions.ToDictionary(x => x.Key, x => x.Value);
		}

        /// <summary>
        /// True when there is at least one entry; an empty set makes it false.
        /// </summary>
        public bool IsNonTransformedDefinitionValid { get { return this.NonTransformedDefinitions.Any(); } }

        public virtual IEnumerable<DataItemDefinition> GetAllDataItemDefinitions()
        {
            return this.NonTransformedDefinitions.SelectMany(x => x.Value.Definition.GetAllDataItemDefinitions());
        }

        protected bool BaseEquals(CalculationBaseDefinition other)
        {
            if (other == null)
                return false;

            if (this.GetType() != other.GetType())
                return false;

            // Equal counts plus an empty difference in both directions means the same key/value
            // pairs, whatever the enumeration order.
            return this._nonTransformedDefinitions.Count == other._nonTransformedDefinitions.Count &&
                  !this._nonTransformedDefinitions.Except(other._nonTransformedDefinitions).Any() &&
                  !other._nonTransformedDefinitions.Except(this._nonTransformedDefinitions).Any();
		}

		protected int GetBaseHashCode()
		{
		  int hash = 1;
		  // Starts at 17 and XORs in each pair's hash; XOR ignores order, so two dictionaries with
		  // the same pairs hash alike, matching BaseEquals. With no entries the result is 17.
		  hash = this._nonTransformedDefinitions.Aggregate(hash * 17, (x, y) => x ^ y.GetHashCode()); // seed map is for the purpose of akward numbers for hash multiplcation // ^: Bitwise XOR operator
		  return hash;
		}
    }
}
