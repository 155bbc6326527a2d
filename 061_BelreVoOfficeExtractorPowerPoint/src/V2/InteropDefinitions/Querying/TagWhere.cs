/*
 * Holds deserialized conditions on a tag: string predicates on its name and value, combined
 * through the $or, $and and $not JSON keys, with unrecognized keys kept in UnknownProperties.
 * GetChildren exposes the nested conditions so the query tree can be walked.
 */
#pragma warning disable CS1591 // Missing xmldoc comment
#pragma warning disable CS0649 // Field never used, never assigned, or has no default (can happen with optional properties)
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    #region TagWhere Definition

    /// <summary>
    /// A set of conditions to identify Tag instances.
    /// </summary>
    public class TagWhere : IQueryNode
    {
        /// <summary>
        /// Name and Value are predicates, not query nodes, so GetChildren never yields them.
        /// </summary>
        public StringPredicate Name { get; set; }

        public StringPredicate Value { get; set; }
        // Logical OR

        [JsonProperty("$or")] public TagWhere[] Or { get; set; }
        // Logical AND

        [JsonProperty("$and")] public TagWhere[] And { get; set; }
        // Logical NOT

        [JsonProperty("$not")] public TagWhere Not { get; set; }

        // N.B. Should probably never be used on a "compiled" variant of the query, but it's here just in case:
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Null entries in $or or $and are skipped while their index is kept, so an Or array of [x,
        /// null, y] yields "$or[0]" and "$or[2]"; Not comes last.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Or != null)
            {
                for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) { yield return ($"$or[{i}]", Or[i]); } }
            }
            if (And != null)
            {
                for (var i = 0; i < And.Length; i++) { if (And[i] != null) { yield return ($"$and[{i}]", And[i]); } }
            }
            if (Not != null) { yield return ("$not", Not); }
        }
    }

    #endregion TagWhere Definition
}
#pragma warning restore CS0649 // Field never used, never assigned, or has no default (can happen with optional properties)
#pragma warning restore CS1591 // Missing xmldoc comment
