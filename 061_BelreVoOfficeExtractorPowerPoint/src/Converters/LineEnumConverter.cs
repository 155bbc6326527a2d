/*
 * Converts the Office interop enumerations that describe a line (stroke style, dash pattern,
 * arrowhead style, arrowhead length and arrowhead width), plus the PowerPoint table-cell border
 * side, into the extractor's schema enums. Each method is a stateless switch that returns the
 * matching schema member and falls back to Unknown for any value without a case, so none of them
 * throws on an unexpected input. The methods share no state and need no call order; each converts
 * one property of a line or border on its own.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    /// <summary>
    /// Needs both Microsoft.Office.Core, for the Mso line and arrowhead enums, and the PowerPoint
    /// interop namespace, for the PpBorderType used by ConvertCellBorderType.
    /// </summary>
    internal static class LineEnumConverter
    {
        /// <summary>
        /// Maps the compound stroke style, either a single stroke or one built from thick and thin
        /// strokes. For example, msoLineThickBetweenThin becomes LineStyleType.ThickBetweenThin.
        /// Mixed is passed through as its own member, separate from Unknown.
        /// </summary>
        internal static LineStyleType ConvertLineStyle(MsoLineStyle interopLineStyle)
        {
            switch (interopLineStyle)
            {
                case MsoLineStyle.msoLineSingle:
                    return LineStyleType.Single;
                case MsoLineStyle.msoLineStyleMixed:
                    return LineStyleType.Mixed;
                case MsoLineStyle.msoLineThickBetweenThin:
                    return LineStyleType.ThickBetweenThin;
                case MsoLineStyle.msoLineThinThick:
                    return LineStyleType.ThinThick;
                case MsoLineStyle.msoLineThickThin:
                    return LineStyleType.ThickThin;
                case MsoLineStyle.msoLineThinThin:
                    return LineStyleType.ThinThin;
            }

            return LineStyleType.Unknown;
        }

        /// <summary>
        /// Maps the dash pattern. The Sys variants keep their own schema members instead of being
        /// merged with the plain Dash and Dot ones, so msoLineSysDash and msoLineDash stay
        /// distinguishable after conversion.
        /// </summary>
        internal static LineDashStyleType ConvertLineDashStyle(MsoLineDashStyle interopDashStyle)
        {
            switch (interopDashStyle)
            {
                case MsoLineDashStyle.msoLineDashStyleMixed:
                    return LineDashStyleType.Mixed;
                case MsoLineDashStyle.msoLineSolid:
                    return LineDashStyleType.Solid;
                case MsoLineDashStyle.msoLineSquareDot:
                    return LineDashStyleType.SquareDot;
                case MsoLineDashStyle.msoLineRoundDot:
                    return LineDashStyleType.RoundDot;
                case MsoLineDashStyle.msoLineDash:
                    return LineDashStyleType.Dash;
                case MsoLineDashStyle.msoLineDashDot:
                    return LineDashStyleType.DashDot;
                case MsoLineDashStyle.msoLineDashDotDot:
                    return LineDashStyleType.DashDotDot;
                case MsoLineDashStyle.msoLineLongDash:
                    return LineDashStyleType.LongDash;
                case MsoLineDashStyle.msoLineLongDashDot:
                    return LineDashStyleType.LongDashDot;
                case MsoLineDashStyle.msoLineLongDashDotDot:
                    return LineDashStyleType.LongDashDotDot;
                case MsoLineDashStyle.msoLineSysDash:
                    return LineDashStyleType.SysDash;
                case MsoLineDashStyle.msoLineSysDot:
                    return LineDashStyleType.SysDot;
                case MsoLineDashStyle.msoLineSysDashDot:
                    return LineDashStyleType.SysDashDot;
            }

            return LineDashStyleType.Unknown;
        }

        /// <summary>
        /// Maps the shape drawn at a line end. msoArrowheadNone becomes LineArrowheadStyle.None,
        /// which is different from Unknown, the result for a value with no case.
        /// </summary>
        public static LineArrowheadStyle ConvertLineArrowheadStyle(MsoArrowheadStyle interopArrowheadStyle)
        {
            switch (interopArrowheadStyle)
            {
                case MsoArrowheadStyle.msoArrowheadNone:
                    return LineArrowheadStyle.None;
                case MsoArrowheadStyle.msoArrowheadTriangle:
                    return LineArrowheadStyle.Triangle;
                case MsoArrowheadStyle.msoArrowheadStealth:
                    return LineArrowheadStyle.Stealth;
                case MsoArrowheadStyle.msoArrowheadDiamond:
                    return LineArrowheadStyle.Diamond;
                case MsoArrowheadStyle.msoArrowheadOval:
                    return LineArrowheadStyle.Oval;
                case MsoArrowheadStyle.msoArrowheadOpen:
                    return LineArrowheadStyle.Open;
                case MsoArrowheadStyle.msoArrowheadStyleMixed:
                    return LineArrowheadStyle.Mixed;
            }

            return LineArrowheadStyle.Unknown;
        }

        /// <summary>
        /// Arrowhead length has three sizes plus Mixed. The interop Medium member carries Length in
        /// its name, but it maps to the plain Medium member of the schema enum.
        /// </summary>
        public static LineArrowheadLength ConvertLineArrowheadLength(MsoArrowheadLength interopArrowheadLength)
        {
            switch (interopArrowheadLength)
            {
                case MsoArrowheadLength.msoArrowheadLengthMixed:
                    return LineArrowheadLength.Mixed;
                case MsoArrowheadLength.msoArrowheadShort:
                    return LineArrowheadLength.Short;
                case MsoArrowheadLength.msoArrowheadLengthMedium:
                    return LineArrowheadLength.Medium;
                case MsoArrowheadLength.msoArrowheadLong:
                    return LineArrowheadLength.Long;
            }

            return LineArrowheadLength.Unknown;
        }

        /// <summary>
        /// Works the same way as ConvertLineArrowheadLength, but for width; for example,
        /// msoArrowheadWide yields LineArrowheadWidth.Wide, and msoArrowheadWidthMedium yields the
        /// plain Medium.
        /// </summary>
        public static LineArrowheadWidth ConvertLineArrowheadWidth(MsoArrowheadWidth interopArrowheadWidth)
        {
            switch (interopArrowheadWidth)
            {
                case MsoArrowheadWidth.msoArrowheadWidthMixed:
                    return LineArrowheadWidth.Mixed;
                case MsoArrowheadWidth.msoArrowheadNarrow:
                    return LineArrowheadWidth.Narrow;
                case MsoArrowheadWidth.msoArrowheadWidthMedium:
                    return LineArrowheadWidth.Medium;
                case MsoArrowheadWidth.msoArrowheadWide:
                    return LineArrowheadWidth.Wide;
            }

            return LineArrowheadWidth.Unknown;
        }

        /// <summary>
        /// Maps which side of a table cell a border sits on, including the two diagonals. Unlike
        /// the other methods in this class it has no Mixed case, so any value that no case matches
        /// maps to CellBorderType.Unknown.
        /// </summary>
        public static CellBorderType ConvertCellBorderType(PpBorderType interopBorderType)
        {
            switch (interopBorderType)
            {
                case PpBorderType.ppBorderTop:
                    return CellBorderType.Top;
                case PpBorderType.ppBorderLeft:
                    return CellBorderType.Left;
                case PpBorderType.ppBorderBottom:
                    return CellBorderType.Bottom;
                case PpBorderType.ppBorderRight:
                    return CellBorderType.Right;
                case PpBorderType.ppBorderDiagonalDown:
                    return CellBorderType.DiagonalDown;
                case PpBorderType.ppBorderDiagonalUp:
                    return CellBorderType.DiagonalUp;
            }

            return CellBorderType.Unknown;
        }
    }
}
