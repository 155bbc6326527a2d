/*
 * Wraps one data item definition as the value stored in the calculation parts' keyed definition
 * maps, with equality and hash taken from that definition.
 */
using System;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.Model.Serialization;

using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    [JsonObject(MemberSerialization.OptIn)]
    public class DefinitionInfo : IEquatable<DefinitionInfo>
    {
        [JsonProperty("Definition")]
        [JsonConverter(typeof(DataItemDefinitionJsonConverter))]
        public readonly IDataItemDefinition Definition;

        [JsonConstructor]
        public DefinitionInfo([JsonProperty("Definition")]IDataItemDefinition definition)
        {
            Contract.Requires(definition != null);
            this.Definition = definition;
        }

        public DefinitionInfo With(IDataItemDefinition def = null)
        {
            return new DefinitionInfo(def ?? this.Definition);
        }

        #region For Identification By Value
        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            // When obj is not a DefinitionInfo, the cast gives null and the typed Equals returns
            // false.
            return Equals(obj as DefinitionInfo);
        }

        public bool Equals(DefinitionInfo other)
        {
            if (other == null)
                return false;
            else
                return this.Definition.Equals(other.Definition);
		}

		public override int GetHashCode()
		{
		  // Matches Equals, which compares only Definition.
		  return Definition.GetHashCode();
		}
        #endregion
    }
}
