#pragma warning disable CS1591
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using Microsoft.Office.Core;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.Core.Schema.Attributes;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.Core.Utilities.Object;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

    /// <summary>
    /// ICachedLineFormat interface.
    /// </summary>
    public interface ICachedLineFormat
    {
        /// <summary>
        /// Element (readonly)
        /// Type: LineFormat (PowerPoint)
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.LineFormat Element { get; }

        /// <summary>
        /// Checks if Visible is not None.
        /// </summary>
        bool TryGetVisible(out Nullable<bool> value);

        /// <summary>
        /// Visible (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Visible { get; }

        /// <summary>
        /// Checks if Weight is not None.
        /// </summary>
        bool TryGetWeight(out Nullable<float> value);

        /// <summary>
        /// Weight (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Weight { get; }

        /// <summary>
        /// Checks if Transparency is not None.
        /// </summary>
        bool TryGetTransparency(out Nullable<float> value);

        /// <summary>
        /// Transparency (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Transparency { get; }

        /// <summary>
        /// Checks if DashStyle is not None.
        /// </summary>
        bool TryGetDashStyle(out Nullable<LineDashStyleType> value);

        /// <summary>
        /// DashStyle (read-write)
        /// Type: LineDashStyleType
        /// </summary>
        Nullable<LineDashStyleType> DashStyle { get; }

        /// <summary>
        /// Checks if Style is not None.
        /// </summary>
        bool TryGetStyle(out Nullable<LineStyleType> value);

        /// <summary>
        /// Style (read-write)
        /// Type: LineStyleType
        /// </summary>
        Nullable<LineStyleType> Style { get; }

        /// <summary>
        /// Checks if Pattern is not None.
        /// </summary>
        bool TryGetPattern(out Nullable<PatternType> value);

        /// <summary>
        /// Pattern (read-write)
        /// Type: PatternType
        /// </summary>
        Nullable<PatternType> Pattern { get; }

        /// <summary>
        /// Checks if InsetPen is not None.
        /// </summary>
        bool TryGetInsetPen(out Nullable<bool> value);

        /// <summary>
        /// InsetPen (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> InsetPen { get; }

        /// <summary>
        /// Checks if BeginArrowheadStyle is not None.
        /// </summary>
        bool TryGetBeginArrowheadStyle(out Nullable<LineArrowheadStyle> value);

        /// <summary>
        /// BeginArrowheadStyle (read-write)
        /// Type: LineArrowheadStyle
        /// </summary>
        Nullable<LineArrowheadStyle> BeginArrowheadStyle { get; }

        /// <summary>
        /// Checks if EndArrowheadStyle is not None.
        /// </summary>
        bool TryGetEndArrowheadStyle(out Nullable<LineArrowheadStyle> value);

        /// <summary>
        /// EndArrowheadStyle (read-write)
        /// Type: LineArrowheadStyle
        /// </summary>
        Nullable<LineArrowheadStyle> EndArrowheadStyle { get; }

        /// <summary>
        /// Checks if BeginArrowheadLength is not None.
        /// </summary>
        bool TryGetBeginArrowheadLength(out Nullable<LineArrowheadLength> value);

        /// <summary>
        /// BeginArrowheadLength (read-write)
        /// Type: LineArrowheadLength
        /// </summary>
        Nullable<LineArrowheadLength> BeginArrowheadLength { get; }

        /// <summary>
        /// Checks if EndArrowheadLength is not None.
        /// </summary>
        bool TryGetEndArrowheadLength(out Nullable<LineArrowheadLength> value);

        /// <summary>
        /// EndArrowheadLength (read-write)
        /// Type: LineArrowheadLength
        /// </summary>
        Nullable<LineArrowheadLength> EndArrowheadLength { get; }

        /// <summary>
        /// Checks if BeginArrowheadWidth is not None.
        /// </summary>
        bool TryGetBeginArrowheadWidth(out Nullable<LineArrowheadWidth> value);

        /// <summary>
        /// BeginArrowheadWidth (read-write)
        /// Type: LineArrowheadWidth
        /// </summary>
        Nullable<LineArrowheadWidth> BeginArrowheadWidth { get; }

        /// <summary>
        /// Checks if EndArrowheadWidth is not None.
        /// </summary>
        bool TryGetEndArrowheadWidth(out Nullable<LineArrowheadWidth> value);

        /// <summary>
        /// EndArrowheadWidth (read-write)
        /// Type: LineArrowheadWidth
        /// </summary>
        Nullable<LineArrowheadWidth> EndArrowheadWidth { get; }

        /// <summary>
        /// Checks if ForeColor is not None.
        /// </summary>
        bool TryGetForeColor(out Microsoft.Office.Interop.PowerPoint.ColorFormat value);

        /// <summary>
        /// ForeColor (read-write)
        /// Type: ICachedColorFormat
        /// </summary>
        ICachedColorFormat ForeColor { get; }

        /// <summary>
        /// Checks if BackColor is not None.
        /// </summary>
        bool TryGetBackColor(out Microsoft.Office.Interop.PowerPoint.ColorFormat value);

        /// <summary>
        /// BackColor (read-write)
        /// Type: ICachedColorFormat
        /// </summary>
        ICachedColorFormat BackColor { get; }
    }
}
#pragma warning restore CS1591
