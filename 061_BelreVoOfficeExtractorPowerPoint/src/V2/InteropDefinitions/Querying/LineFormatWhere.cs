using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Predicate logic for querying line formatting properties.
    /// </summary>
    public class LineFormatWhere : IQueryNode
    {
        /// <summary>Filter by visibility.</summary>
        public BoolPredicate? Visible { get; set; }
        
        /// <summary>Filter by weight.</summary>
        public FloatPredicate? Weight { get; set; }
        
        /// <summary>Filter by transparency.</summary>
        public FloatPredicate? Transparency { get; set; }
        
        /// <summary>Filter by dash style.</summary>
        public StringPredicate? DashStyle { get; set; }
        
        /// <summary>Filter by line style.</summary>
        public StringPredicate? Style { get; set; }
        
        /// <summary>Filter by pattern.</summary>
        public StringPredicate? Pattern { get; set; }
        
        /// <summary>Filter by inset pen setting.</summary>
        public BoolPredicate? InsetPen { get; set; }
        
        /// <summary>Filter by begin arrowhead style.</summary>
        public StringPredicate? BeginArrowheadStyle { get; set; }
        
        /// <summary>Filter by end arrowhead style.</summary>
        public StringPredicate? EndArrowheadStyle { get; set; }
        
        /// <summary>Filter by begin arrowhead length.</summary>
        public StringPredicate? BeginArrowheadLength { get; set; }
        
        /// <summary>Filter by end arrowhead length.</summary>
        public StringPredicate? EndArrowheadLength { get; set; }
        
        /// <summary>Filter by begin arrowhead width.</summary>
        public StringPredicate? BeginArrowheadWidth { get; set; }
        
        /// <summary>Filter by end arrowhead width.</summary>
        public StringPredicate? EndArrowheadWidth { get; set; }
        
        /// <summary>Filter by fore color.</summary>
        public ColorFormatWhere? ForeColor { get; set; }
        
        /// <summary>Filter by back color.</summary>
        public ColorFormatWhere? BackColor { get; set; }
        
        /// <summary>Logical OR combination.</summary>
        [JsonProperty("$or")] public LineFormatWhere[]? Or { get; set; }
        
        /// <summary>Logical AND combination.</summary>
        [JsonProperty("$and")] public LineFormatWhere[]? And { get; set; }
        
        /// <summary>Logical NOT combination.</summary>
        [JsonProperty("$not")] public LineFormatWhere? Not { get; set; }

        /// <summary>Unknown properties.</summary>
        [JsonExtensionData] public Dictionary<string, JToken?>? UnknownProperties { get; set; }

        /// <summary>
        /// Only ForeColor and BackColor are nested query nodes. The bool, float and string
        /// predicates are leaves and are never yielded.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            // Names match the camelCase JSON property names, so a reported path such as
            // "foreColor" or "$and[2]" can be located in the caller's filter.
            if (ForeColor != null) yield return ("foreColor", ForeColor);
            if (BackColor != null) yield return ("backColor", BackColor);
            // Null entries in $or and $and are skipped, but the loop index is kept. With $and of
            // [null, a, null, b], the children are "$and[1]" and "$and[3]", matching their
            // positions in the source array.
            if (Or != null) for (int i = 0; i < Or.Length; i++) if (Or[i] != null) yield return ($"$or[{i}]", Or[i]!);
            if (And != null) for (int i = 0; i < And.Length; i++) if (And[i] != null) yield return ($"$and[{i}]", And[i]!);
            // $not is a single node, not an array, so its path carries no index.
            if (Not != null) yield return ("$not", Not);
        }
    }
}
