/*
 * Describes a deserialized query against a color format. It holds optional predicates on RGB,
 * type, theme color index, brightness and tint/shade, combined through "$or", "$and" and "$not"
 * keys that nest further nodes of the same type. JSON keys that map to no property are kept in
 * UnknownProperties. GetChildren exposes the nested nodes with labels that name their JSON
 * position.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class ColorFormatWhere : IQueryNode
    {
        public StringPredicate Rgb { get; set; }

        public StringPredicate Type { get; set; }

        public StringPredicate ThemeColorIndex { get; set; }

        public FloatPredicate Brightness { get; set; }

        public FloatPredicate TintAndShade { get; set; }

        [JsonProperty("$or")]
        public ColorFormatWhere[] Or { get; set; }

        [JsonProperty("$and")]
        public ColorFormatWhere[] And { get; set; }

        [JsonProperty("$not")]
        public ColorFormatWhere Not { get; set; }

        /// <summary>
        /// Any JSON key without a matching property is collected here instead of being dropped;
        /// nothing in this class reads it.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Yields "$or" entries, then "$and" entries, then "$not". Null entries are skipped but
        /// keep their slot number, so Or = [a, null, b] gives "$or[0]" and "$or[2]".
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Or != null)
            {
                for (int i = 0; i < Or.Length; i++)
                {
                    if (Or[i] != null) yield return ($"$or[{i}]", Or[i]);
                }
            }

            if (And != null)
            {
                for (int i = 0; i < And.Length; i++)
                {
                    if (And[i] != null) yield return ($"$and[{i}]", And[i]);
                }
            }

            if (Not != null) yield return ("$not", Not);
        }
    }
}
