/*
 * Plain data classes hold the per-cell style values of a table style update. The values are
 * grouped into fill, font, borders, alignment, margins and text runs, and the nested parts are
 * separate holder classes with their own nullable members.
 */
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// What a style update sets on a cell; what is left null stays as it is.
    /// </summary>
    internal class TableCellProperties
    {
        public int? IndentLevel { get; set; }
        public CellFill Fill { get; set; }
        public FontDefinition Font { get; set; }
        public CellBorders Borders { get; set; }
        public TableCellHorizontalAlignment? HorizontalAlignment { get; set; }
        public TableCellVerticalAlignment? VerticalAlignment { get; set; }
        public CellMargins Margins { get; set; }
        /// <summary>
        /// Each run carries its own text and an optional FontDefinition.
        /// </summary>
        public List<TextRunType> TextRuns { get; set; }
    }

    internal class CellFill
    {
        public string Color { get; set; }
        public float? Transparency { get; set; }
    }

    internal class CellBorders
    {
        /// <summary>
        /// Each side is a separate BorderAttributes, so the four sides can have different colors
        /// and weights.
        /// </summary>
        public BorderAttributes Top { get; set; }
        public BorderAttributes Bottom { get; set; }
        public BorderAttributes Left { get; set; }
        public BorderAttributes Right { get; set; }
    }

    internal class CellMargins
    {
        public float? Top { get; set; }
        public float? Bottom { get; set; }
        public float? Left { get; set; }
        public float? Right { get; set; }
    }
}
