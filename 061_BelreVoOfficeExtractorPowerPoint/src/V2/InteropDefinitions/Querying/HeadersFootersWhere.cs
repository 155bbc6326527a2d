/*
 * Describes a filter over a slide's full header/footer set, as read from JSON with
 * Newtonsoft.Json. It holds a title-slide bool predicate, one HeaderFooterWhere per part (header,
 * footer, date and time, slide number), and $or, $and and $not branches of this same type.
 * Unmatched JSON properties land in UnknownProperties. GetChildren lists the nested filter objects
 * with their path names, and CompiledHeadersFootersWhere.From compiles the whole object.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Predicate logic for querying headers and footers objects.
    /// </summary>
    public class HeadersFootersWhere : IQueryNode
    {
        /// <summary>Filter by display on title slide.</summary>
        public BoolPredicate? DisplayOnTitleSlide { get; set; }
        
        /// <summary>Filter by header.</summary>
        public HeaderFooterWhere? Header { get; set; }
        
        /// <summary>Filter by footer.</summary>
        public HeaderFooterWhere? Footer { get; set; }
        
        /// <summary>Filter by date and time.</summary>
        public HeaderFooterWhere? DateAndTime { get; set; }
        
        /// <summary>Filter by slide number.</summary>
        public HeaderFooterWhere? SlideNumber { get; set; }
        
        /// <summary>Logical OR combination.</summary>
        [JsonProperty("$or")] public HeadersFootersWhere[]? Or { get; set; }
        
        /// <summary>Logical AND combination.</summary>
        [JsonProperty("$and")] public HeadersFootersWhere[]? And { get; set; }
        
        /// <summary>Logical NOT combination.</summary>
        [JsonProperty("$not")] public HeadersFootersWhere? Not { get; set; }

        /// <summary>Unknown properties.</summary>
        [JsonExtensionData] public Dictionary<string, JToken?>? UnknownProperties { get; set; }

        /// <summary>
        /// Yields nested filters in a fixed order: the four parts, then the $or entries, the $and
        /// entries and $not. DisplayOnTitleSlide is a leaf predicate and is not yielded.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            // Part paths use names such as "header" and "dateAndTime"; these children are
            // HeaderFooterWhere nodes, not this type.
            if (Header != null) yield return ("header", Header);
            if (Footer != null) yield return ("footer", Footer);
            if (DateAndTime != null) yield return ("dateAndTime", DateAndTime);
            if (SlideNumber != null) yield return ("slideNumber", SlideNumber);
            // Null branch entries are skipped while the path keeps the original array index; for
            // example, And = [null, x] yields only "$and[1]".
            if (Or != null) for (int i = 0; i < Or.Length; i++) if (Or[i] != null) yield return ($"$or[{i}]", Or[i]!);
            if (And != null) for (int i = 0; i < And.Length; i++) if (And[i] != null) yield return ($"$and[{i}]", And[i]!);
            if (Not != null) yield return ("$not", Not);
        }
    }
}
