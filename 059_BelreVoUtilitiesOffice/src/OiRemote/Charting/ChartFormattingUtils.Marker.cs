using System;
using System.Collections.Generic;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    /// <summary>
    /// Shared low-level chart formatting helpers.
    /// </summary>
    /// <remarks>
    /// These helpers are host-agnostic: they accept Excel or PowerPoint chart objects
    /// via <c>object</c> and set their members through dynamic binding.
    /// </remarks>
    internal static partial class ChartFormattingUtils
    {
        // ------------------------------------------------------------------
        // Series-level marker (vertex) styling
        // ------------------------------------------------------------------

        /// <summary>
        /// Applies a <see cref="ChartMarkerInfo"/> to a single chart series.
        /// </summary>
        /// <param name="series">
        /// A chart series object that exposes the marker members. Marker styling is
        /// dispatched via dynamic binding so that different host types are handled uniformly.
        /// </param>
        /// <param name="info">Marker style info to apply (style, size, fill, line). May be null.</param>
        /// <param name="context">
        /// Identifies which host the <paramref name="series"/> belongs to. Used to choose the
        /// correct PIA enum type for <c>MarkerStyle</c>.
        /// </param>
        /// <param name="prefix">
        /// Optional prefix (for example <c>"markers.rising"</c>) used when reporting which
        /// properties were applied. Can be null.
        /// </param>
        /// <param name="applied">
        /// Optional list to append <c>"&lt;prefix&gt;.style"</c>, <c>"&lt;prefix&gt;.size"</c>,
        /// <c>"&lt;prefix&gt;.fill.colorRgb"</c>, and <c>"&lt;prefix&gt;.line.colorRgb"</c>
        /// applied-property names to. Can be null.
        /// </param>
        internal static void ApplyMarker(
            object series,
            ChartMarkerInfo info,
            OfficeAppContext context,
            string prefix = null,
            List<string> applied = null)
        {
            // A null info returns before any member is touched, so the series keeps its current
            // markers and nothing is added to applied.
            if (info == null) return;

            // MarkerStyle must be set with the enum type of the host that owns the series, so
            // context picks the Excel or PowerPoint XlMarkerStyle. The PowerPoint
            // xlMarkerStyleNone value is passed as the fallback argument.
            TrySetPiaEnum<Microsoft.Office.Interop.Excel.XlMarkerStyle, Microsoft.Office.Interop.PowerPoint.XlMarkerStyle>(
                (object v) => ((dynamic)series).MarkerStyle = v,
                info.Style,
                Microsoft.Office.Interop.PowerPoint.XlMarkerStyle.xlMarkerStyleNone,
                context,
                applied,
                Path(prefix, "style"),
                null);

            // Each property goes through its own setter call. A missing size, fill or line is
            // passed on as null rather than stopping the rest.
            TrySet<int>((int v) => ((dynamic)series).MarkerSize = v,
                info.Size, applied, Path(prefix, "size"), (Action<Exception>)null);

            // The ?. operator yields a null colour when info has no Fill, so this step does not
            // throw for a partial style.
            TrySetColor((int v) => ((dynamic)series).MarkerBackgroundColor = v,
                info.Fill?.ColorRgb, applied, Path(prefix, "fill.colorRgb"));

            // The recorded name is "line.colorRgb", so reports follow the style's structure, not
            // the interop member name.
            TrySetColor((int v) => ((dynamic)series).MarkerForegroundColor = v,
                info.Line?.ColorRgb, applied, Path(prefix, "line.colorRgb"));
        }
    }
}
