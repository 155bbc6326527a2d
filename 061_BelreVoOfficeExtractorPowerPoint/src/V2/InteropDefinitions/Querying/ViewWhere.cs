/*
 * JSON-bound query node that describes conditions on a view, which CompiledViewWhere.From turns
 * into a matcher. The logical branches are read from the $or, $and and $not keys. Newtonsoft
 * places any other unrecognised JSON keys in UnknownProperties instead of discarding them.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class ViewWhere : IQueryNode
    {
        public StringPredicate Type { get; set; }

        public IntPredicate ActiveSlideId { get; set; }

        public IntPredicate Zoom { get; set; }

        public SlideWhere ActiveSlide { get; set; }

        [JsonProperty("$or")]
        public ViewWhere[] Or { get; set; }

        [JsonProperty("$and")]
        public ViewWhere[] And { get; set; }

        [JsonProperty("$not")]
        public ViewWhere Not { get; set; }

        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Lazily yields nested query nodes with path labels for tree walks. Null array entries are
        /// skipped, but each label keeps the original index, so the second element of $or is
        /// reported as $or[1] even if the first is null.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if(this.ActiveSlide != null)
            {
                yield return ("activeSlide", this.ActiveSlide);
            }
            if(this.Or != null)
            {
                for(int i = 0; i < this.Or.Length; i++)
                {
                    if(this.Or[i] != null)
                    {
                        yield return ($"$or[{i}]", this.Or[i]);
                    }
                }
            }
            if(this.And != null)
            {
                for(int i = 0; i < this.And.Length; i++)
                {
                    if(this.And[i] != null)
                    {
                        yield return ($"$and[{i}]", this.And[i]);
                    }
                }
            }
            if(this.Not != null)
            {
                yield return ("$not", this.Not);
            }
        }
    }
}
