using System;
using EvtaTra.Utilities;
using DMLinkLibB;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// Holds styles for a table cell, such as Bold, Segoe UI etc
    /// </summary>
    public class CellStyles
    {
        /// <summary>
        /// Whether the cell should be Bolded.
        /// </summary>
        public bool Bold { get; set; }

        /// <summary>
        /// Whether the cell should be Underlined.
        /// </summary>
        public bool Underline { get; set; }

        /// <summary>
        /// Whether the cell should be Italicized.
        /// </summary>
        public bool Italics { get; set; }

        /// <summary>
        /// Position in cell where text should start, horizontally.
        /// </summary>
        public string AlignHorizontal { get; set; }

        /// <summary>
        /// Position in cell where text should start, vertically.
        /// </summary>
        public string AlignVertical { get; set; }

        /// <summary>
        /// Sets the table cell formats using the variables inside this class.
        /// </summary>
        /// <param name="cell">The table cell to apply the formats to.</param>
        public void SetTableCellFormats(iDMTableCell cell)
        {
            // Any exception, including a null cell, is logged and swallowed, so a failed cell
            // leaves the styles it already received in place and the caller is never told.
            try
            {
                // No point in doing soemthing if the cell has no text
                if (String.IsNullOrWhiteSpace(cell.Text)) { return; }

                iDMStyle style = cell.Style;
                style.Bold = Bold;
                // Underline is only ever switched on here; a false value leaves whatever underline
                // the cell's style already had.
                if (Underline) { style.Underline = iDMStyle.dmStyleUnderlineType.dmStyleUnderlineSingle; }
                style.Italic = Italics;
                style.AlignHorizontal = setAlignHorizontal(AlignHorizontal);
                style.AlignVertical = setAlignVertical(AlignVertical);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to setTableCellFormats : " + e.Message, e);
            }
        }
        /// <summary>
        /// Returns dmStyleAlignVerticalType from htmlElementCSSStyles style value.
        /// </summary>
        /// <param name="alignVerticalAtt">Style value such as Middle from Style dictionary.</param>
        /// <returns>dmStyleAlignVerticalType associated with the style</returns>
        private iDMStyle.dmStyleAlignVerticalType setAlignVertical(string alignVerticalAtt)
        {
            // The match is case-sensitive, so "Middle" or "TOP" falls through to the default and
            // becomes bottom alignment. A null value also lands on the default.
            switch (alignVerticalAtt)
            {
                case "center":
                case "middle":
                    return iDMStyle.dmStyleAlignVerticalType.dmStyleAlignVerticalMiddle;
                case "top":
                case "baseline":
                case "text-top":
                    return iDMStyle.dmStyleAlignVerticalType.dmStyleAlignVerticalTop;
                case "bottom":
                case "text-bottom":
                    return iDMStyle.dmStyleAlignVerticalType.dmStyleAlignVerticalBottom;
                default:
                    // Unknown, empty or null values map to bottom, the same result as an explicit
                    // "bottom".
                    return iDMStyle.dmStyleAlignVerticalType.dmStyleAlignVerticalBottom;
            }
        }
        /// <summary>
        /// Returns dmStyleAlignHorizontalType from htmlElementCSSStyles style value.
        /// </summary>
        /// <param name="alignHorizontalAtt">Style value such as Center from Style dictionary.</param>
        /// <returns>dmStyleAlignHorizontalType associated with the style</returns>
        private iDMStyle.dmStyleAlignHorizontalType setAlignHorizontal(string alignHorizontalAtt)
        {
            // The match is case-sensitive; null, empty, "left" and anything unrecognised all
            // become left alignment.
            switch (alignHorizontalAtt)
            {
                case "center":
                    return iDMStyle.dmStyleAlignHorizontalType.dmStyleAlignHorizontalCenter;
                case "right":
                case "justify": //NOTE: Sort of, Excel Automation doesn't have anything else vaguely close.
                    return iDMStyle.dmStyleAlignHorizontalType.dmStyleAlignHorizontalRight;
                default:
                    return iDMStyle.dmStyleAlignHorizontalType.dmStyleAlignHorizontalLeft;
            }
        }
    }
}
