/*
 * This is a JSON-bound condition on slide show settings. Each property is an optional predicate,
 * and $or, $and and $not nest further conditions of the same kind. Through IQueryNode, GetChildren
 * exposes only those nested conditions.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class SlideShowSettingsWhere :
        IQueryNode
    {
        public StringPredicate ShowType { get; set; }
        public BoolPredicate ShowWithAnimation { get; set; }
        public BoolPredicate ShowWithNarration { get; set; }
        public BoolPredicate LoopUntilStopped { get; set; }
        public IntPredicate StartingSlide { get; set; }
        public IntPredicate EndingSlide { get; set; }
        public StringPredicate AdvanceMode { get; set; }
        public StringPredicate RangeType { get; set; }

        [JsonProperty("$or")]
        public SlideShowSettingsWhere[] Or { get; set; }
        [JsonProperty("$and")]
        public SlideShowSettingsWhere[] And { get; set; }
        [JsonProperty("$not")]
        public SlideShowSettingsWhere Not { get; set; }

        /// <summary>
        /// Json.NET stores here any JSON property that matches no member, so unrecognised keys are
        /// kept rather than dropped.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Yields each non-null $or and $and entry with a label holding its array index, then $not.
        /// The third $or entry is labelled "$or[2]" even when earlier entries are null. The
        /// predicate properties are leaves and are never returned.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Or != null)
            {
                for (var i = 0; i < Or.Length; i++)
                {
                    if (Or[i] != null)
                        yield return ($"$or[{i}]", Or[i]);
                }
            }

            if (And != null)
            {
                for (var i = 0; i < And.Length; i++)
                {
                    if (And[i] != null)
                        yield return ($"$and[{i}]", And[i]);
                }
            }

            if (Not != null)
                yield return ("$not", Not);
        }
    }
}
