/*
 * Forms the historical part of a calculation: the base's untransformed definitions plus one
 * required transformed definition. Its technical parameters are gathered from both at
 * construction. Its data item list is the union of both lists, and equality adds the transformed
 * definition to the base comparison.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class CalculationHistoricalDefinition : CalculationBaseDefinition, IEquatable<CalculationHistoricalDefinition>
    {
        [JsonProperty("TransformedDefinition")]
        public readonly DataItemDefinition TransformedDefinition;
        private TechnicalParametersDefinition _technicalParameters;

        public TechnicalParametersDefinition TechnicalParameters { get { return _technicalParameters; } }

        [JsonConstructor]
        public CalculationHistoricalDefinition(
            [JsonProperty("TransformedDefinition")]        DataItemDefinition transformedDefinition,
            [JsonProperty("NonTransformedDefinitions")]    IEnumerable<KeyValuePair<string, DefinitionInfo>> nonTransformedDefinitions
            )
            : base(nonTransformedDefinitions)
        {
            // This check runs only after the base constructor has already copied the untransformed
            // definitions.
            Contract.Requires(transformedDefinition != null);

            this.TransformedDefinition = transformedDefinition;
            var allTechParams = new List<string>();
            // Enumerates the caller's sequence a second time, after the base did so once.
            // Parameters therefore follow that sequence's order, then come the transformed
            // definition's parameters.
            foreach (var definition in nonTransformedDefinitions)
            {
                allTechParams.AddRange(definition.Value.Definition.TechnicalParameters.TechnicalParameters);
            }
            allTechParams.AddRange(TransformedDefinition.TechnicalParameters.TechnicalParameters);
            this._technicalParameters = new TechnicalParametersDefinition(allTechParams);
        }

      public CalculationHistoricalDefinition With(DataItemDefinition tranedDef = null, IEnumerable<KeyValuePair<string, DefinitionInfo>> nonTranedDefs = null)
      {
        // Null arguments keep current values; the base constructor copies the reused entries into
        // a new dictionary.
        return new CalculationHistoricalDefinition(tranedDef ?? this.TransformedDefinition, nonTranedDefs ?? this.NonTransformedDefinitions);
      }

        /// <summary>
        /// Valid when the transformed definition's FQL item reports itself valid.
        /// </summary>
        public bool IsTransformedDefinitionValid { get { return TransformedDefinition.FqlDataItem.IsValid; } }

        #region ICalculationDependencyNode interface
        public override IEnumerable<DataItemDefinition> GetAllDataItemDefinitions()
        {
            // Union drops items present in both the untransformed and the transformed lists.
            return base.GetAllDataItemDefinitions().Union(TransformedDefinition.GetAllDataItemDefinitions());
        }
        #endregion

        #region Implement for IEquatable interface
        public override bool Equals(object obj)
        {
            return Equals(obj as CalculationHistoricalDefinition);
        }

        public bool Equals(CalculationHistoricalDefinition other)
        {
            if (other == null)
                return false;

            // BaseEquals also requires the same runtime type and the same untransformed entries.
            return this.BaseEquals(other) &&
                    this.TransformedDefinition.Equals(other.TransformedDefinition);
        }

        public override int GetHashCode()
        {
            // Example: base hash b and transformed hash t give b*17 ^ t.
            return this.GetBaseHashCode() * 17 ^ this.TransformedDefinition.GetHashCode();
        }
        #endregion
    }
}
