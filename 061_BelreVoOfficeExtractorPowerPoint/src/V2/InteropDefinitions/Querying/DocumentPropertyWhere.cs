/*
 * Describes a document-property query deserialized with Json.NET. Typed predicates cover the
 * property's name, its type and one value for each value kind. The $or, $and and $not combinators
 * nest further queries of the same type. Keys that do not bind to any member are kept in
 * UnknownProperties.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using System.Collections.Generic;
using System;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class DocumentPropertyWhere : IQueryNode
    {
        public StringPredicate Name
        {
            get;
            set;
        }

        public StringPredicate Type
        {
            get;
            set;
        }

        public StringPredicate StringValue
        {
            get;
            set;
        }

        public DoublePredicate FloatValue
        {
            get;
            set;
        }

        public IntPredicate NumberValue
        {
            get;
            set;
        }

        public BoolPredicate BooleanValue
        {
            get;
            set;
        }

        public DateTimePredicate DateValue
        {
            get;
            set;
        }

        [JsonProperty("$or")]
        public DocumentPropertyWhere[] Or
        {
            get;
            set;
        }

        [JsonProperty("$and")]
        public DocumentPropertyWhere[] And
        {
            get;
            set;
        }

        [JsonProperty("$not")]
        public DocumentPropertyWhere Not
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
        /// Every other property is a predicate, so the only children are the combinators. Null $or
        /// and $and entries are skipped, and the remaining ones keep their original index in the
        /// label, for example "$and[1]".
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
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
