/*
 * Holds deserialized conditions on a table style: string predicates on Id and Name, combined
 * through the $or, $and and $not JSON keys, with unrecognized JSON keys kept in UnknownProperties.
 * CompiledTableStyleWhere.From converts it into the form used for matching, and GetChildren
 * exposes the nested condition nodes so the query tree can be walked.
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
    #region TableStyleWhere Definition

    /// <summary>
    /// A set of conditions to identify Style instances.
    /// </summary>
    public class TableStyleWhere : IQueryNode
    {
        /// <summary>
        /// A null predicate sets no condition on the id; From then leaves the compiled predicate
        /// null. Name behaves the same way.
        /// </summary>
        public StringPredicate Id { get; set; }

        public StringPredicate Name { get; set; }
        // Logical OR

        [JsonProperty("$or")] public TableStyleWhere[] Or { get; set; }
        // Logical AND

        [JsonProperty("$and")] public TableStyleWhere[] And { get; set; }
        // Logical NOT

        [JsonProperty("$not")] public TableStyleWhere Not { get; set; }

        // N.B. Should probably never be used on a "compiled" variant of the query, but it's here just in case:
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Only combinator children are yielded, because Id and Name are predicates rather than
        /// query nodes. Null array entries are skipped but keep their index, so the second $or
        /// entry is labelled "$or[1]" even when the first is null.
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

    #endregion TableStyleWhere Definition
}
#pragma warning restore CS0649 // Field never used, never assigned, or has no default (can happen with optional properties)
#pragma warning restore CS1591 // Missing xmldoc comment
