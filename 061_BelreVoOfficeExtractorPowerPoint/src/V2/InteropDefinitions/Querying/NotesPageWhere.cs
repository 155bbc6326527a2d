/*
 * Holds the deserialized JSON query for a notes page, with a single shape filter plus the $or,
 * $and and $not combinators. Keys that match no property are kept in UnknownProperties.
 * GetChildren exposes each set child node under a path-like label such as "shapes" or "$and[2]".
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class NotesPageWhere : IQueryNode
    {
        public ShapeWhere Shapes { get; set; }
        [JsonProperty("$or")]
        public NotesPageWhere[] Or { get; set; }
        [JsonProperty("$and")]
        public NotesPageWhere[] And { get; set; }
        [JsonProperty("$not")]
        public NotesPageWhere Not { get; set; }
        /// <summary>
        /// Any JSON key not bound to a property is collected here by Newtonsoft.Json.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Shapes != null)
            {
                yield return ("shapes", Shapes);
            }

            // Null array entries yield nothing, but the labels keep array positions, so indices
            // can have gaps.
            if (Or != null)
            {
                for (int __i = 0; __i < Or.Length; __i++)
                {
                    if (Or[__i] != null)
                    {
                        yield return ($"$or[{__i}]", Or[__i]);
                    }
                }
            }

            if (And != null)
            {
                for (int __i = 0; __i < And.Length; __i++)
                {
                    if (And[__i] != null)
                    {
                        yield return ($"$and[{__i}]", And[__i]);
                    }
                }
            }

            if (Not != null)
            {
                yield return ("$not", Not);
            }
        }
    }
}
