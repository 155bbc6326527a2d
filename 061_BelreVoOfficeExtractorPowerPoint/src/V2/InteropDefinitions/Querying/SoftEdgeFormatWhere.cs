using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// JSON-bound filter for a soft-edge format. Type and Radius are scalar predicates; only the
    /// logical operands nest.
    /// </summary>
    public class SoftEdgeFormatWhere : IQueryNode
    {
        /// <summary>
        /// Optional. Specifies the query to perform on the
        /// <see cref="SoftEdgeFormat.Type"/> property.
        /// </summary>
        public StringPredicate Type { get; set; }

        /// <summary>
        /// Optional. Specifies the query to perform on the
        /// <see cref="SoftEdgeFormat.Radius"/> property.
        /// </summary>
        public FloatPredicate Radius { get; set; }

        /// <summary>
        /// Logical OR of a comma-separated array (within square brackets [ ]).
        /// </summary>
        [JsonProperty("$or")]
        public SoftEdgeFormatWhere[] Or { get; set; }

        /// <summary>
        /// Logical AND of a comma-separated array (within square brackets [ ]).
        /// This is useful if you need to perform multiple query actions on
        /// the same collection.
        /// </summary>
        [JsonProperty("$and")]
        public SoftEdgeFormatWhere[] And { get; set; }

        /// <summary>
        /// Logical NOT of an object (within curly braces { }).
        /// </summary>
        [JsonProperty("$not")]
        public SoftEdgeFormatWhere Not { get; set; }

        /// <summary>
        /// Field.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Enumerates all children items for this node.
        /// </summary>
        /// <returns>All children.</returns>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            // Type and Radius are leaves, so only the logical operands are reported as children.
            if (Or is not null)
            {
                for (var i = 0; i < Or.Length; i++)
                {
                    if (Or[i] is not null) { yield return ($"$or[{i}]", Or[i]); }
                }
            }
            if (And is not null)
            {
                for (var i = 0; i < And.Length; i++)
                {
                    if (And[i] is not null) { yield return ($"$and[{i}]", And[i]); }
                }
            }
            if (Not is not null) { yield return ($"$not", Not); }
        }
    }
}
