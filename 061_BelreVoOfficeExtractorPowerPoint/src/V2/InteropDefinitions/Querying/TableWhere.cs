/*
 * Holds deserialized conditions on a table: its parent shape, six layout flags, title, background,
 * style, rows and columns, combined through $or, $and and $not, with unrecognized JSON keys kept
 * in UnknownProperties. CompiledTableWhere.From compiles it for matching, and GetChildren lists
 * every nested query node with a path label.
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
    #region TableWhere Definition

    /// <summary>
    /// A set of conditions to identify Table instances.
    /// </summary>
    public class TableWhere : IQueryNode
    {
        /// <summary>
        /// When this is set, a table without a parent shape does not match.
        /// </summary>
        public ShapeWhere ParentShape { get; set; }

        /// <summary>
        /// The flag predicates pass unchanged into the compiled query; a null flag predicate is not
        /// checked.
        /// </summary>
        public BoolPredicate FirstCol { get; set; }

        public BoolPredicate FirstRow { get; set; }

        public BoolPredicate HorizBanding { get; set; }

        public BoolPredicate LastCol { get; set; }

        public BoolPredicate LastRow { get; set; }

        public BoolPredicate VertBanding { get; set; }

        public StringPredicate Title { get; set; }

        public TableBackgroundWhere Background { get; set; }

        public TableStyleWhere Style { get; set; }

        /// <summary>
        /// This is satisfied when at least one row matches, not every row; Columns works the same
        /// way.
        /// </summary>
        public TableRowWhere Rows { get; set; }

        public TableColumnWhere Columns { get; set; }
        // Logical OR

        [JsonProperty("$or")] public TableWhere[] Or { get; set; }
        // Logical AND

        [JsonProperty("$and")] public TableWhere[] And { get; set; }
        // Logical NOT

        [JsonProperty("$not")] public TableWhere Not { get; set; }

        // N.B. Should probably never be used on a "compiled" variant of the query, but it's here just in case:
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Nested Where nodes come first, labelled with their JSON names, followed by combinator
        /// entries; the flag and title predicates are not query nodes and are left out. Example:
        /// with Rows set and And holding [null, x], the output is ("rows", Rows) then ("$and[1]",
        /// x).
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (ParentShape != null) { yield return ("parentShape", ParentShape); }
            if (Background != null) { yield return ("background", Background); }
            if (Style != null) { yield return ("style", Style); }
            if (Rows != null) { yield return ("rows", Rows); }
            if (Columns != null) { yield return ("columns", Columns); }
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

    #endregion TableWhere Definition
}
#pragma warning restore CS0649 // Field never used, never assigned, or has no default (can happen with optional properties)
#pragma warning restore CS1591 // Missing xmldoc comment
