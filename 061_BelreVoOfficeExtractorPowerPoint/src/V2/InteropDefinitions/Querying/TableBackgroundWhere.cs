using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// JSON-bound filter for a table background. Every member is an optional sub-query on a nested
    /// format object, plus the usual logical operands. Unrecognised keys are collected into
    /// UnknownProperties instead of being rejected.
    /// </summary>
    public class TableBackgroundWhere : IQueryNode
    {
        /// <summary>
        /// Optional. Specifies a query on the <see cref="TableBackground.Fill"/>
        /// object.
        /// </summary>
        public FillFormatWhere Fill { get; set; }

        /// <summary>
        /// Optional. Specifies a query on the <see cref="TableBackground.Picture"/>
        /// object.
        /// </summary>
        public PictureFormatWhere Picture { get; set; }

        /// <summary>
        /// Optional. Specifies a query on the <see cref="TableBackground.Reflection"/>
        /// object.
        /// </summary>
        public ReflectionFormatWhere Reflection { get; set; }

        /// <summary>
        /// Optional. Specifies a query on the <see cref="TableBackground.Shadow"/>
        /// object.
        /// </summary>
        public ShadowFormatWhere Shadow { get; set; }

        /// <summary>
        /// Logical OR of a comma-separated array (within square brackets [ ]).
        /// </summary>
        [JsonProperty("$or")]
        public TableBackgroundWhere[] Or { get; set; }

        /// <summary>
        /// Logical AND of a comma-separated array (within square brackets [ ]).
        /// This is useful if you need to perform multiple query actions on
        /// the same collection.
        /// </summary>
        [JsonProperty("$and")]
        public TableBackgroundWhere[] And { get; set; }

        /// <summary>
        /// Logical NOT of an object (within curly braces { }).
        /// </summary>
        [JsonProperty("$not")]
        public TableBackgroundWhere Not { get; set; }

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
            // Every object-valued member is reported with its camelCase JSON key, so a walker can
            // build paths such as "fill" or "$and[1]".
            if (Fill is not null) { yield return ("fill", Fill); }
            if (Picture is not null) { yield return ("picture", Picture); }
            if (Reflection is not null) { yield return ("reflection", Reflection); }
            if (Shadow is not null) { yield return ("shadow", Shadow); }
            if (Or is not null)
            {
                // Null array entries are skipped but keep their original index in the name, so
                // "$or[2]" still refers to the third JSON element.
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
