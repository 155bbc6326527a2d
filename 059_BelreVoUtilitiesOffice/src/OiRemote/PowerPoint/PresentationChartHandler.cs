using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint
{
    /// <summary>
    /// Reads the charts on a presentation's slides, as the presentation primitives report them.
    /// </summary>
    public static class PresentationChartHandler
    {
        /// <summary>
        /// The charts of the slides the options name by id (all slides when none), among the shapes they
        /// name (all shapes when none), in slide and shape order; read at the options' detail level.
        /// </summary>
        public static List<ChartInfo> GetCharts(Presentation presentation, GetPresentationChartsOptions options)
        {
            var detail = options?.Detail == Charting.ChartDetailLevel.Full ? ChartDetailLevel.Full : ChartDetailLevel.Summary;
            var charts = new List<ChartInfo>();
            foreach (Slide slide in presentation.Slides)
            {
                string slideId = slide.SlideID.ToString();
                if (options?.SlideIds?.Count > 0 && !options.SlideIds.Contains(slideId))
                {
                    continue;
                }

                foreach (Shape shape in slide.Shapes)
                {
                    bool named = options?.ShapeRefs == null || options.ShapeRefs.Count == 0 ||
                                 options.ShapeRefs.Any(r => r.Id == shape.Id.ToString() && (r.SlideId == null || r.SlideId == slideId));
                    if (named && shape.HasChart == MsoTriState.msoTrue)
                    {
                        charts.Add(new ChartInfo(shape.Chart, null, detail));
                    }
                }
            }

            return charts;
        }
    }
}
