/*
 * Describes a custom-layout query as deserialized from JSON, using Json.NET. Each property is an
 * optional condition, and a null property places no constraint. $or, $and and $not are mapped
 * explicitly to these property names. Any JSON property that does not bind to a member is
 * collected in UnknownProperties instead of being dropped. CompiledCustomLayoutWhere.From turns
 * this tree into its evaluator, and GetChildren exposes the nested query nodes to the IQueryNode
 * code.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class CustomLayoutWhere : IQueryNode
    {
        public MasterWhere ParentMaster
        {
            get;
            set;
        }

        public StringPredicate Name
        {
            get;
            set;
        }

        public FloatPredicate Height
        {
            get;
            set;
        }

        public FloatPredicate Width
        {
            get;
            set;
        }

        public StringPredicate MatchingName
        {
            get;
            set;
        }

        public BoolPredicate Preserved
        {
            get;
            set;
        }

        public BoolPredicate DisplayMasterShapes
        {
            get;
            set;
        }

        public BoolPredicate FollowMasterBackground
        {
            get;
            set;
        }

        public FillFormatWhere Background
        {
            get;
            set;
        }

        public HeadersFootersWhere HeadersFooters
        {
            get;
            set;
        }

        public ShapeWhere Shapes
        {
            get;
            set;
        }

        /// <summary>
        /// Kept as an array so positions survive into the compiled query and into the "$or[i]"
        /// child labels.
        /// </summary>
        [JsonProperty("$or")]
        public CustomLayoutWhere[] Or
        {
            get;
            set;
        }

        [JsonProperty("$and")]
        public CustomLayoutWhere[] And
        {
            get;
            set;
        }

        [JsonProperty("$not")]
        public CustomLayoutWhere Not
        {
            get;
            set;
        }

        /// <summary>
        /// Json.NET puts every unbound JSON property here, so a misspelled key ends up in this
        /// dictionary instead of causing an error.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties
        {
            get;
            set;
        }

        /// <summary>
        /// Yields only the properties that are themselves query nodes, each with a label.
        /// Predicates such as Name or Height are not yielded. The order is parentMaster,
        /// background, headersFooters, shapes, $or, $and, $not. As an iterator, it reads the
        /// properties when it is enumerated, not when it is called.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (ParentMaster != null)
            {
                yield return ("parentMaster", ParentMaster);
            }

            if (Background != null)
            {
                yield return ("background", Background);
            }

            if (HeadersFooters != null)
            {
                yield return ("headersFooters", HeadersFooters);
            }

            if (Shapes != null)
            {
                yield return ("shapes", Shapes);
            }

            if ((Or) != null)
            {
                // Null entries are skipped but the index is kept, so Or = [x, null, y] yields
                // "$or[0]" and "$or[2]".
                for (int __i = 0; __i < Or.Length; __i++)
                {
                    if (Or[__i] != null)
                    {
                        yield return ($"$or[{__i}]", Or[__i]);
                    }
                }
            }

            if ((And) != null)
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
