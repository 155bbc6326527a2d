using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using ColorFormat = Microsoft.Office.Interop.PowerPoint.ColorFormat;
using LineFormat = Microsoft.Office.Interop.PowerPoint.LineFormat;
using OEIPPT = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using OEIPPTEnums = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// The line format definition.
    /// </summary>
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Core.V2.Schema.LineFormat), typeof(LineFormatQuery))]
    public static class LineFormatDefinition
    {
        /// <summary>
        /// Gets a value that indicates whether the fill is visible.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The visible.</returns>
        public static bool? Visible(LineFormat lf)
        {
            // Reading Visible through the interop can throw when the line format does not support
            // it; a failed read yields null, so a caller can tell "not readable" apart from "not
            // visible".
            if(!SafeAccessor.TryGet(() => lf.Visible, out MsoTriState val))
                return null;

            // Only msoTrue maps to true. msoFalse, msoTriStateMixed and msoTriStateToggle all
            // become false, so a mixed state across a selection is reported as not visible.
            return val == MsoTriState.msoTrue;
        }

        /// <summary>
        /// Gets the weight of the line. Read/write Single.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The weight.</returns>
        public static float? Weight(LineFormat lf)
            => lf.Weight;

        /// <summary>
        /// Gets the transparency of a line.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The transparency.</returns>
        public static float? Transparency(LineFormat lf)
            => lf.Transparency;
        /// <summary>
        /// Gets the dash style of a line.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The dash style type.</returns>
        public static OEIPPTEnums.LineDashStyleType? DashStyle(LineFormat lf)
        {
            // A line with no dash style the interop can report may throw on read; that case
            // becomes null rather than a converted enum value.
            if (!SafeAccessor.TryGet(() => lf.DashStyle, out MsoLineDashStyle val))
                return null;

            // The interop enum is converted into the product's own dash style type, so no Office
            // type leaks into the schema returned to callers.
            return OEIPPT.LineEnumConverter.ConvertLineDashStyle(val);
        }

        /// <summary>
        /// Gets the style of a line.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The line style type.</returns>
        public static OEIPPTEnums.LineStyleType? Style(LineFormat lf)
        {
            // A failed read of Style yields null, and the converter is reached only with a value
            // the interop actually returned.
            if(!SafeAccessor.TryGet(() => lf.Style, out MsoLineStyle val))
                return null;

            // The conversion goes through the shared line converter, so any new interop style
            // value must be mapped there as well.
            return OEIPPT.LineEnumConverter.ConvertLineStyle(val);
        }

        /// <summary>
        /// Gets a value that represents the pattern of a line.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The pattern type.</returns>
        public static OEIPPTEnums.PatternType? Pattern(LineFormat lf)
        {
            // The pattern enum comes from the fill converter rather than the line converter,
            // because both lines and fills share the same pattern type.
            if(!SafeAccessor.TryGet(() => lf.Pattern, out MsoPatternType val))
                return null;

            return OEIPPT.FillEnumConverter.ConvertPatternType(val);
        }

        /// <summary>
        /// Gets a value that indicates whether the AutoSize property takes into account the width of arrows at the ends of lines.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The inset pen.</returns>
        public static bool? InsetPen(LineFormat lf)
        {
            // InsetPen is read through the safe accessor because not every line format exposes it;
            // a throwing read returns null.
            if(!SafeAccessor.TryGet(() => lf.InsetPen, out MsoTriState val))
                return null;
            
            // As with Visible, any tri-state other than msoTrue, mixed included, is reported as
            // false.
            return val == MsoTriState.msoTrue;
        }

        /// <summary>
        /// Gets the arrowhead style at the beginning of a line.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The line arrowhead style (begin).</returns>
        public static OEIPPTEnums.LineArrowheadStyle? BeginArrowheadStyle(LineFormat lf)
        {
            // The begin and end arrowhead reads are separate calls, so one end can fail and yield
            // null while the other still returns a value.
            if(!SafeAccessor.TryGet(() => lf.BeginArrowheadStyle, out MsoArrowheadStyle val))
                return null;
            
            return OEIPPT.LineEnumConverter.ConvertLineArrowheadStyle(val);
        }

        /// <summary>
        /// Gets the arrowhead style at the end of a line.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The line arrowhead style (end).</returns>
        public static OEIPPTEnums.LineArrowheadStyle? EndArrowheadStyle(LineFormat lf)
        {
            // Both ends share the same converter, so the begin and end results always use the same
            // mapping.
            if(!SafeAccessor.TryGet(() => lf.EndArrowheadStyle, out MsoArrowheadStyle val))
                return null;
            
            return OEIPPT.LineEnumConverter.ConvertLineArrowheadStyle(val);
        }

        /// <summary>
        /// Gets a value that represents the arrowhead length at the beginning of a line.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The line arrowhead length (begin).</returns>
        public static OEIPPTEnums.LineArrowheadLength? BeginArrowheadLength(LineFormat lf)
        {
            // A failed read of the arrowhead length gives null; the converter only ever sees a
            // value that was read successfully.
            if(!SafeAccessor.TryGet(() => lf.BeginArrowheadLength, out MsoArrowheadLength val))
                return null;
            
            return OEIPPT.LineEnumConverter.ConvertLineArrowheadLength(val);
        }

        /// <summary>
        /// Gets a value that represents the arrowhead length at the end of a line.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The line arrowhead length (end).</returns>
        public static OEIPPTEnums.LineArrowheadLength? EndArrowheadLength(LineFormat lf)
        {
            if(!SafeAccessor.TryGet(() => lf.EndArrowheadLength, out MsoArrowheadLength val))
                return null;
            
            return OEIPPT.LineEnumConverter.ConvertLineArrowheadLength(val);
        }

        /// <summary>
        /// Gets a value that represents the width of the arrowhead at the beginning of the specified line.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The line arrowhead width (begin).</returns>
        public static OEIPPTEnums.LineArrowheadWidth? BeginArrowheadWidth(LineFormat lf)
        {
            // The arrowhead width follows the same guarded pattern: a read that throws gives null,
            // and a successful read is converted.
            if(!SafeAccessor.TryGet(() => lf.BeginArrowheadWidth, out MsoArrowheadWidth val))
                return null;
            
            return OEIPPT.LineEnumConverter.ConvertLineArrowheadWidth(val);
        }

        /// <summary>
        /// Gets a value that represents the width of the arrowhead at the end of the specified line.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The line arrowhead width (end).</returns>
        public static OEIPPTEnums.LineArrowheadWidth? EndArrowheadWidth(LineFormat lf)
        {
            if(!SafeAccessor.TryGet(() => lf.EndArrowheadWidth, out MsoArrowheadWidth val))
                return null;
            
            return OEIPPT.LineEnumConverter.ConvertLineArrowheadWidth(val);
        }

        /// <summary>
        /// Gets a ColorFormat object that represents the color of the foreground.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The color format.</returns>
        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static ColorFormat ForeColor(LineFormat lf)
            => lf.ForeColor;
        /// <summary>
        /// Gets a ColorFormat object that represents the color of the background.
        /// Not all line format attributes are definition on all line format types. Please refer to
        /// MSDN to verify if you are naviating to the right type.
        /// </summary>
        /// <param name="lf">The lf.</param>
        /// <returns>The color format.</returns>
        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static ColorFormat BackColor(LineFormat lf)
            => lf.BackColor;
    }
}
