/*
 * Describes a design query deserialized with Json.NET: a name predicate, a nested slide-master
 * query and the $or, $and and $not combinators. Unbound JSON properties collect in
 * UnknownProperties.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class DesignWhere : IQueryNode
    {
        public StringPredicate Name
        {
            get;
            set;
        }

        public MasterWhere SlideMaster
        {
            get;
            set;
        }

        [JsonProperty("$or")]
        public DesignWhere[] Or
        {
            get;
            set;
        }

        [JsonProperty("$and")]
        public DesignWhere[] And
        {
            get;
            set;
        }

        [JsonProperty("$not")]
        public DesignWhere Not
        {
            get;
            set;
        }

        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties
        {
            get;
            set;
        }

        /// <summary>
        /// Yields the nested query nodes in this order: slideMaster, then non-null $or and $and
        /// entries labelled with their original array index, then $not. Name is a predicate, not a
        /// node, so it is never yielded.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (SlideMaster != null)
            {
                yield return ("slideMaster", SlideMaster);
            }

            if ((Or) != null)
            {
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
