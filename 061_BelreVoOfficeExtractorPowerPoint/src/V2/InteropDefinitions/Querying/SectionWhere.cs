/*
 * Defines the deserialized shape of a section filter. It has optional predicates on name, slide
 * count and first slide index, plus $or, $and and $not sub-filters read from those JSON keys.
 * Newtonsoft's extension-data attribute gathers unrecognised JSON keys into UnknownProperties
 * instead of dropping them.
 */
using System.Collections.Generic;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class SectionWhere : IQueryNode
    {
        public StringPredicate? Name { get; set; }
        public IntPredicate? SlidesCount { get; set; }
        public IntPredicate? FirstSlideIndex { get; set; }

        [JsonProperty("$or")]
        public SectionWhere[]? Or { get; set; }
        [JsonProperty("$and")]
        public SectionWhere[]? And { get; set; }

        [JsonProperty("$not")]
        public SectionWhere? Not { get; set; }

        [JsonExtensionData]
        public Dictionary<string, JToken>? UnknownProperties { get; set; }

        /// <summary>
        /// Yields each non-null child with a label built from its JSON key and array position. Null
        /// elements are skipped, but later elements keep their original index, so an $or holding A,
        /// null and C yields $or[0] and $or[2].
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Or is not null)
            {
                for (int i = 0; i < Or.Length; i++)
                {
                    if (Or[i] is not null)
                        yield return ($"$or[{i}]", Or[i]);
                }
            }
            
            if (And is not null)
            {
                for (int i = 0; i < And.Length; i++)
                {
                    if (And[i] is not null)
                        yield return ($"$and[{i}]", And[i]);
                }
            }
            
            if (Not is not null)
                yield return ($"$not", Not);
        }
    }
}
