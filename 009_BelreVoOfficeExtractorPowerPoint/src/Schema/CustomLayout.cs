/*
 * A custom slide layout: background fill, header and footer settings, size, names, a preserved
 * flag, and its own shape list.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using System.Collections.Generic;

    public class CustomLayout
    {
        public FillFormat Background { get; set; }
        /// <summary>
        /// The master-related flags sit beside Background and are copied as values; nothing here
        /// resolves the master's background or shapes.
        /// </summary>
        public bool? DisplayMasterShapes { get; set; }
        public bool? FollowMasterBackground { get; set; }
        public HeadersFooters HeadersFooters { get; set; }
        public float? Height { get; set; }
        public string MatchingName { get; set; }
        public string Name { get; set; }
        public bool? Preserved { get; set; }
        public IList<Shape> Shapes { get; set; }
        public float? Width { get; set; }
    }
}
