/*
 * Forms the intraday part of a calculation, which has only the base's untransformed definitions.
 * Its technical parameters are collected from those definitions at construction, and equality and
 * hashing are the base ones.
 */
using System.Collections.Generic;

using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class CalculationIntradayDefinition : CalculationBaseDefinition
    {
        private TechnicalParametersDefinition _technicalParameters;
        public TechnicalParametersDefinition TechnicalParameters { get { return _technicalParameters; } }

        [JsonConstructor]
        public CalculationIntradayDefinition(
            [JsonProperty("NonTransformedDefinitions")]    IEnumerable<KeyValuePair<string, DefinitionInfo>> nonTransformedDefinitions
            )
            : base(nonTransformedDefinitions)
        {
            var allTechParams = new List<string>();
            // Order follows the input sequence; with no entries the set is built from an empty
            // list.
            foreach (var definition in nonTransformedDefinitions)
            {
                allTechParams.AddRange(definition.Value.Definition.TechnicalParameters.TechnicalParameters);
            }
            this._technicalParameters = new TechnicalParametersDefinition(allTechParams);
        }

      public CalculationIntradayDefinition With(IEnumerable<KeyValuePair<string, DefinitionInfo>> nonTransDefs = null)
      {
        // A null argument reuses the current entries, which the base constructor copies into a new
        // dictionary.
        return new CalculationIntradayDefinition(nonTransDefs ?? this.NonTransformedDefinitions);
      }

        #region Implement for IEquatable interface
        public override bool Equals(object obj)
        {
            return Equals(obj as CalculationIntradayDefinition);
        }

        public bool Equals(CalculationIntradayDefinition other)
        {
            if (other == null)
                return false;

            // BaseEquals also rejects an argument of a different runtime type.
            return this.BaseEquals(other);
        }

        public override int GetHashCode()
        {
            return this.GetBaseHashCode();
        }
        #endregion
    }
}
