/*
 * Formats single points of a chart series: ApplyPoints looks up each requested point on a dynamic
 * series object and passes it to ApplyPoint, which sets fill, line, explosion and data-label
 * options from a ChartPointInfo. Both methods pass the same prefix, applied and warnings lists
 * along, so the paths recorded for a point nest under points[index].
 */
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    internal static partial class ChartFormattingUtils
    {
        internal static void ApplyPoint(
            dynamic point,
            ChartPointInfo info,
            OfficeAppContext context,
            string prefix = null,
            List<string> applied = null,
            List<string> warnings = null)
        {
            if (info == null)
                return;

            ApplyFill(point.Format.Fill, info.Fill);
            ApplyLine(point.Format.Line, info.Line);
            TrySet(v => point.Explosion = v, info.Explosion, applied, Path(prefix, "explosion"));
            TrySet(v => point.HasDataLabel = v, info.HasDataLabel, applied, Path(prefix, "hasDataLabel"));
            if (info.DataLabel != null)
            {
                // A supplied DataLabel forces the label on, overriding a HasDataLabel of false set
                // just above.
                point.HasDataLabel = true;
                ApplyPointDataLabel(point.DataLabel, info.DataLabel, context, Path(prefix, "dataLabel"), applied, warnings);
            }
        }

        internal static void ApplyPoints(
            dynamic series,
            List<ChartPointInfo> points,
            OfficeAppContext context,
            List<string> applied = null,
            string prefix = null,
            List<string> warnings = null)
        {
            if (points == null)
                return;

            foreach (var pointInfo in points)
            {
                dynamic point;
                try
                {
                    // Index is zero-based, and the Points call is given one more, so index 0
                    // addresses Points(1).
                    point = series.Points(pointInfo.Index + 1);
                }
                catch (Exception)
                {
                    // A point that cannot be fetched is recorded as not-found and skipped, so the
                    // remaining points are still formatted.
                    applied?.Add(Path(prefix, $"points[{pointInfo.Index}]:not-found"));
                    continue;
                }

                ApplyPoint(point, pointInfo, context, Path(prefix, $"points[{pointInfo.Index}]"), applied, warnings);
            }
        }
    }
}
