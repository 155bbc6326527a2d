using System.Collections.Generic;

using DMInterfaces.Pitchbook.Models.PrimitivesApi;

using BelreVo.Utilities.Office.OiRemote.Charting;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint
{
    /// <summary>
    /// Query filter for listing charts in a presentation. Both lists being null means every chart
    /// matches, and ShapeRefs overrides SlideIds when both are set. Detail only controls how much
    /// is returned for each matching chart.
    /// </summary>
    public class GetPresentationChartsOptions
    {
        /// <summary>
        /// Optional list of slide ids that filter the results.
        /// Only charts in slides that are present in this filter are returned.
        /// This option is ignored if ShapeRefs is also specified.
        /// If null this filter is skipped and considered a match to any slide id.
        /// </summary>
        public List<string> SlideIds { get; set; }

        /// <summary>
        /// Optional list of shape refs that filter the results.
        /// Only charts in shapes that are present in this list are returned.
        /// If null this filter is skipped and considered a match to any shape.
        /// </summary>
        public List<ShapeRef> ShapeRefs { get; set; }

        /// <summary>
        /// The level of detail to include with each chart result.
        /// </summary>
        public ChartDetailLevel Detail { get; set; }
    }
}
