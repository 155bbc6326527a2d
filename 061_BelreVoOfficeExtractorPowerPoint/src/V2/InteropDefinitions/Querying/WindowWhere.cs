/*
 * JSON-bound query node that describes conditions on a window, which CompiledWindowWhere.From
 * compiles into a matcher. Its View property nests a ViewWhere, so one query can constrain a
 * window, its view and that view's active slide. The $or, $and and $not keys hold the logical
 * branches, and Newtonsoft's extension data puts any unrecognised keys in UnknownProperties.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class WindowWhere : IQueryNode
    {
        public BoolPredicate Active { get; set; }

        public StringPredicate Caption { get; set; }

        public StringPredicate WindowState { get; set; }

        public FloatPredicate Width { get; set; }

        public FloatPredicate Height { get; set; }

        public FloatPredicate Top { get; set; }

        public FloatPredicate Left { get; set; }

        public ViewWhere View { get; set; }

        [JsonProperty("$or")]
        public WindowWhere[] Or { get; set; }

        [JsonProperty("$and")]
        public WindowWhere[] And { get; set; }

        [JsonProperty("$not")]
        public WindowWhere Not { get; set; }

        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Yields only the properties that are themselves query nodes: the view filter and each
        /// non-null logical branch, labelled with its original array index, such as $and[2]. The
        /// predicate properties are not reported.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if(this.View != null)
            {
                yield return ("view", this.View);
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
