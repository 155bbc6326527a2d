using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// JSON-bound filter for one slide. Every property is optional; a null property places no
    /// condition. Unrecognised JSON keys land in UnknownProperties rather than failing
    /// deserialization, so a misspelled field silently constrains nothing unless something inspects
    /// that dictionary.
    /// </summary>
    public class SlideWhere : IQueryNode
    {
        /// <summary>
        /// Optional. Specifies the query to perform on the
        /// <see cref="Slide.Index"/> property.
        /// </summary>
        public IntPredicate Index { get; set; }

        /// <summary>
        /// Optional. Specifies the query to perform on the
        /// <see cref="Slide.SlideId"/> property.
        /// </summary>
        public IntPredicate SlideId { get; set; }

        /// <summary>
        /// Optional. Specifies the query to perform on the
        /// <see cref="Slide.Name"/> property.
        /// </summary>
        public StringPredicate Name { get; set; }

        /// <summary>
        /// Optional. Specifies the query to perform on the
        /// <see cref="Slide.SlideNumber"/> property.
        /// </summary>
        public IntPredicate SlideNumber { get; set; }

        /// <summary>
        /// Optional. Specifies the query to perform on the
        /// <see cref="Slide.Layout"/> property.
        /// </summary>
        public StringPredicate Layout { get; set; }

        /// <summary>
        /// Optional. Specifies a query on the <see cref="Slide.Design"/>
        /// object.
        /// </summary>
        public DesignWhere Design { get; set; }

        /// <summary>
        /// Optional. Specifies a query on the <see cref="Slide.CustomLayout"/>
        /// object.
        /// </summary>
        public CustomLayoutWhere CustomLayout { get; set; }

        /// <summary>
        /// Optional. Specifies the query to perform on the
        /// <see cref="Slide.Hidden"/> property.
        /// </summary>
        public BoolPredicate Hidden { get; set; }

        /// <summary>
        /// Optional. Specifies the query to perform on the
        /// <see cref="Slide.DisplayMasterShapes"/> property.
        /// </summary>
        public BoolPredicate DisplayMasterShapes { get; set; }

        /// <summary>
        /// Optional. Specifies the query to perform on the
        /// <see cref="Slide.FollowMasterBackground"/> property.
        /// </summary>
        public BoolPredicate FollowMasterBackground { get; set; }

        /// <summary>
        /// Optional. Specifies a query on the <see cref="Slide.Background"/>
        /// object.
        /// </summary>
        public FillFormatWhere Background { get; set; }

        /// <summary>
        /// Optional. Specifies a query on the <see cref="Slide.HeadersFooters"/>
        /// object.
        /// </summary>
        public HeadersFootersWhere HeadersFooters { get; set; }

        /// <summary>
        /// Optional. Specifies a query on the <see cref="Slide.NotesPage"/>
        /// object.
        /// </summary>
        public NotesPageWhere NotesPage { get; set; }

        /// <summary>
        /// Optional. Specifies a query on the
        /// <see cref="Slide.Tags"/> collection.
        /// </summary>
        public TagWhere Tags { get; set; }

        /// <summary>
        /// Optional. Specifies a query on the
        /// <see cref="Slide.Shapes"/> collection.
        /// </summary>
        public ShapeWhere Shapes { get; set; }

        /// <summary>
        /// Logical OR of a comma-separated array (within square brackets [ ]).
        /// </summary>
        [JsonProperty("$or")]
        public SlideWhere[] Or { get; set; }

        /// <summary>
        /// Logical AND of a comma-separated array (within square brackets [ ]).
        /// This is useful if you need to perform multiple query actions on
        /// the same collection.
        /// </summary>
        [JsonProperty("$and")]
        public SlideWhere[] And { get; set; }

        /// <summary>
        /// Logical NOT of an object (within curly braces { }).
        /// </summary>
        [JsonProperty("$not")]
        public SlideWhere Not { get; set; }

        /// <summary>
        /// Field.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Enumerates all children items for this node.
        /// </summary>
        /// <returns>All children.</returns>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            // Only object-valued sub-queries and logical operands are yielded as children; scalar
            // predicates such as Index or Hidden are leaves and never appear here. The names
            // follow camelCase JSON keys so a walker can build a path like "shapes" or "$or[2]".
            if (Design is not null) { yield return ("design", Design); }
            if (CustomLayout is not null) { yield return ("customLayout", CustomLayout); }
            if (Background is not null) { yield return ("background", Background); }
            if (HeadersFooters is not null) { yield return ("headersFooters", HeadersFooters); }
            if (NotesPage is not null) { yield return ("notesPage", NotesPage); }
            if (Tags is not null) { yield return ("tags", Tags); }
            if (Shapes is not null) { yield return ("shapes", Shapes); }
            if (Or is not null)
            {
                // The index in the yielded name is the position in the original array, so null
                // entries are skipped without renumbering; with [a, null, b] the children are
                // "$or[0]" and "$or[2]".
                for (var i = 0; i < Or.Length; i++)
                {
                    if (Or[i] is not null) { yield return ($"$or[{i}]", Or[i]); }
                }
            }
            if (And is not null)
            {
                for (var i = 0; i < And.Length; i++)
                {
                    if (And[i] is not null) { yield return ($"$and[{i}]", And[i]); }
                }
            }
            // Not is yielded last, after Or and And, so any walker sees children in a fixed order:
            // object sub-queries, then $or, $and, $not.
            if (Not is not null) { yield return ($"$not", Not); }
        }
    }
}
