/*
 * Describes a header/footer filter as read from JSON with Newtonsoft.Json. It holds optional text,
 * visibility, use-format and format predicates, plus $or, $and and $not branches that nest this
 * same type. JSON properties with no matching member are collected into UnknownProperties instead
 * of being dropped. GetChildren exposes the nested filter branches with their path names, and
 * CompiledHeaderFooterWhere.From turns the object into its evaluable form.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Predicate logic for querying header/footer objects.
    /// </summary>
    public class HeaderFooterWhere : IQueryNode
    {
        /// <summary>Filter by text.</summary>
        public StringPredicate? Text { get; set; }
        
        /// <summary>Filter by visibility.</summary>
        public BoolPredicate? Visible { get; set; }
        
        /// <summary>Filter by use format.</summary>
        public BoolPredicate? UseFormat { get; set; }
        
        /// <summary>Filter by format string.</summary>
        public StringPredicate? Format { get; set; }
        
        /// <summary>Logical OR combination.</summary>
        [JsonProperty("$or")] public HeaderFooterWhere[]? Or { get; set; }
        
        /// <summary>Logical AND combination.</summary>
        [JsonProperty("$and")] public HeaderFooterWhere[]? And { get; set; }
        
        /// <summary>Logical NOT combination.</summary>
        [JsonProperty("$not")] public HeaderFooterWhere? Not { get; set; }

        /// <summary>Unknown properties.</summary>
        [JsonExtensionData] public Dictionary<string, JToken?>? UnknownProperties { get; set; }

        /// <summary>
        /// Yields only the logical branches; the property predicates are leaves and are not
        /// children here.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            // Null entries are skipped but keep their original index in the path, so Or = [a,
            // null, b] yields "$or[0]" and "$or[2]".
            if (Or != null) for (int i = 0; i < Or.Length; i++) if (Or[i] != null) yield return ($"$or[{i}]", Or[i]!);
            if (And != null) for (int i = 0; i < And.Length; i++) if (And[i] != null) yield return ($"$and[{i}]", And[i]!);
            // The path names reuse the $or, $and and $not JSON names given in the attributes
            // above.
            if (Not != null) yield return ("$not", Not);
        }
    }
}
