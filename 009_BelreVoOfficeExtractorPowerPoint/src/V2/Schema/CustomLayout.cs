/*
 * A slide layout under a master: background fill, header and footer settings, size, names and its
 * own shapes.
 */
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class CustomLayout
{
    public FillFormat Background { get; set; }

    public bool? DisplayMasterShapes { get; set; }

    public bool? FollowMasterBackground { get; set; }

    public HeadersFooters HeadersFooters { get; set; }

    public float? Height { get; set; }

    public string MatchingName { get; set; }

    public string Name { get; set; }

    public bool? Preserved { get; set; }

    public IList<Shape> Shapes { get; set; }

    public float? Width { get; set; }

    /// <summary>
    /// Upward link to a Master; Master holds layouts through CustomLayouts, so the two can
    /// reference each other.
    /// </summary>
    public Master ParentMaster { get; set; }
}
