/*
 * Carries chart-query inputs: which presentation, which slide ids and shape references, and the
 * chart detail level to return.
 */
using System.Collections.Generic;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.Utilities.Office.OiRemote.Charting;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    public class GetChartsOptions
    {
        public PresentationRef PresentationRef { get; set; }
        public List<string> SlideIds { get; set; }
        public List<ShapeRef> ShapeRefs { get; set; }
        public ChartDetailLevel Detail { get; set; }
    }
}
