using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    /// <summary>
    /// Query controlling which custom layout properties are returned.
    /// </summary>
    public class CustomLayoutsQuery : IQueryNode
    {
        /// <summary>
        /// Gets or sets a value indicating whether the layout name should be returned.
        /// </summary>
        public bool? Name { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the layout height should be returned.
        /// </summary>
        public bool? Height { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the layout width should be returned.
        /// </summary>
        public bool? Width { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the matching master name should be returned.
        /// </summary>
        public bool? MatchingName { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the layout is preserved during save operations.
        /// </summary>
        public bool? Preserved { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the layout displays layout shapes.
        /// </summary>
        public bool? DisplayMasterShapes { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the layout should follow master background.
        /// </summary>
        public bool? FollowMasterBackground { get; set; }

        /// <summary>
        /// Gets or sets the background fill format query for the layout.
        /// </summary>
        public FillFormatQuery? Background { get; set; }

        /// <summary>
        /// Gets or sets the headers and footers query for the layout.
        /// </summary>
        public HeadersFootersQuery? HeadersFooters { get; set; }

        /// <summary>
        /// Gets or sets the collection of shape queries for the layout.
        /// </summary>
        public ShapesQuery? Shapes { get; set; }

        /// <summary>
        /// Gets or sets the parent master query for the layout.
        /// </summary>
        public MasterQuery? ParentMaster { get; set; }

        /// <summary>
        /// Optional filter applied before returning layout records.
        /// </summary>
        [JsonProperty("$where")]
        public CustomLayoutWhere? Where { get; set; }

        /// <summary>
        /// Captures unsupported JSON properties for validation.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken>? UnknownProperties { get; set; }

        /// <summary>
        /// Only object-valued branches become children; the boolean flags are read directly from
        /// this node.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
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

            // ParentMaster leads back up to a MasterQuery, whose CustomLayouts can point down here
            // again, so the query tree can nest as deep as the JSON does.
            if (ParentMaster != null)
            {
                yield return ("parentMaster", ParentMaster);
            }

            // The filter is yielded as a child with the same $where key used when serialising it.
            if (Where != null)
            {
                yield return ("$where", Where);
            }
        }
    }
}
