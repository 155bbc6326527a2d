/*
 * Builds a LineFormat from a cached line, copying only the properties a LineFormatQuery flags. A
 * null cache or query, or a cache rejected by the compiled Where filter, gives null instead of a
 * partly filled object. Style, dash, pattern and arrowhead values are copied as they are. The fore
 * and back colours are built by ColorFormatExtractor from the query's colour sub-queries.
 */
using System.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    #region Using Directives

    using PowerPoint.Core.Schema.Enums;
    using PowerPoint.Core.V2.Schema;
    using PowerPoint.OfficeInterop.V2.InteropDefinitions;
    using PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
    using PowerPoint.OfficeInterop.V2.Querying.Queries;
    using System.Linq;

    #endregion

    public static class LineFormatExtractor
    {
        internal static LineFormat ExtractLineFormat(ICachedLineFormat cached, LineFormatQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            // A null compiled filter means no condition, so any non-null cached line is extracted.
            var compiledWhere = CompiledLineFormatWhere.From(query.Where);
            if (compiledWhere != null)
            {
                if (!compiledWhere.Matches(cached))
                {
                    return null;
                }
            }

            var lineFormat = new LineFormat();

            // Each copy tests its flag against true, so a false or null flag leaves the field
            // null; asking only for Weight returns a LineFormat whose other scalar fields are all
            // null.
            lineFormat.Visible = query.Visible == true ? cached.Visible : default(bool?);
            lineFormat.Weight = query.Weight == true ? cached.Weight : default(float?);
            lineFormat.Transparency = query.Transparency == true ? cached.Transparency : default(float?);
            lineFormat.DashStyle = query.DashStyle == true ? cached.DashStyle : default(LineDashStyleType?);
            lineFormat.Style = query.Style == true ? cached.Style : default(LineStyleType?);
            lineFormat.Pattern = query.Pattern == true ? cached.Pattern : default(PatternType?);
            lineFormat.InsetPen = query.InsetPen == true ? cached.InsetPen : default(bool?);

            // Begin and end arrowhead style, length and width each have their own flag, so one end
            // can be requested without the other.
            lineFormat.BeginArrowheadStyle = query.BeginArrowheadStyle == true ? cached.BeginArrowheadStyle : default(LineArrowheadStyle?);
            lineFormat.EndArrowheadStyle = query.EndArrowheadStyle == true ? cached.EndArrowheadStyle : default(LineArrowheadStyle?);
            lineFormat.BeginArrowheadLength = query.BeginArrowheadLength == true ? cached.BeginArrowheadLength : default(LineArrowheadLength?);
            lineFormat.EndArrowheadLength = query.EndArrowheadLength == true ? cached.EndArrowheadLength : default(LineArrowheadLength?);
            lineFormat.BeginArrowheadWidth = query.BeginArrowheadWidth == true ? cached.BeginArrowheadWidth : default(LineArrowheadWidth?);
            lineFormat.EndArrowheadWidth = query.EndArrowheadWidth == true ? cached.EndArrowheadWidth : default(LineArrowheadWidth?);

            // No flag here gates the colours; whether they come back depends on the sub-queries
            // passed to ColorFormatExtractor.
            lineFormat.ForeColor = ColorFormatExtractor.ExtractColorFormat(cached.ForeColor, query.ForeColor);
            lineFormat.BackColor = ColorFormatExtractor.ExtractColorFormat(cached.BackColor, query.BackColor);

            return lineFormat;
        }
    }
}
