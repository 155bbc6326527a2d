/*
 * Describes a deserialized query against a color scheme. It holds one optional string predicate
 * for each of the twelve named scheme slots (dark, light, accent and hyperlink colors), combined
 * through "$or", "$and" and "$not" keys that nest further nodes of the same type. Unmapped JSON
 * keys are captured in UnknownProperties, and GetChildren lists the nested nodes with labels that
 * point back to their JSON location.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class ColorSchemeWhere : IQueryNode
    {
        public StringPredicate Dark1 { get; set; }

        public StringPredicate Light1 { get; set; }

        public StringPredicate Dark2 { get; set; }

        public StringPredicate Light2 { get; set; }

        public StringPredicate Accent1 { get; set; }

        public StringPredicate Accent2 { get; set; }

        public StringPredicate Accent3 { get; set; }

        public StringPredicate Accent4 { get; set; }

        public StringPredicate Accent5 { get; set; }

        public StringPredicate Accent6 { get; set; }

        public StringPredicate Hyperlink { get; set; }

        public StringPredicate FollowedHyperlink { get; set; }

        [JsonProperty("$or")]
        public ColorSchemeWhere[] Or { get; set; }

        [JsonProperty("$and")]
        public ColorSchemeWhere[] And { get; set; }

        [JsonProperty("$not")]
        public ColorSchemeWhere Not { get; set; }

        /// <summary>
        /// Catches any JSON key that matches no property, such as a slot name spelled differently,
        /// instead of discarding it; this class never reads it.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The order is "$or" items, then "$and" items, then "$not". The label index is the array
        /// position, so it still counts null items that are skipped.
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
