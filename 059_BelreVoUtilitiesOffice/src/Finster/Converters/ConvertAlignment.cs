using System.Linq;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using Microsoft.Office.Core;
using powerpoint = Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Finster.Converters
{
    /// <summary>
    /// Defines how to convert text horizontal alignment values between finster and PowerPoint
    /// </summary>
    internal class ConvertHorizontalAlignment
    {
        /// <summary>
        /// Every finster entry should be matched to a PowerPoint entry
        /// </summary>
        private static readonly Dictionary<TableCellHorizontalAlignment, powerpoint.PpParagraphAlignment>
            _map = new Dictionary<TableCellHorizontalAlignment, powerpoint.PpParagraphAlignment>
        {
            { TableCellHorizontalAlignment.left, powerpoint.PpParagraphAlignment.ppAlignLeft },
            { TableCellHorizontalAlignment.center, powerpoint.PpParagraphAlignment.ppAlignCenter },
            { TableCellHorizontalAlignment.right, powerpoint.PpParagraphAlignment.ppAlignRight },
            { TableCellHorizontalAlignment.justify, powerpoint.PpParagraphAlignment.ppAlignJustify },
            { TableCellHorizontalAlignment.distributed, powerpoint.PpParagraphAlignment.ppAlignJustify },
        };

        /// <summary>
        /// Returns a PowerPoint enumeration value corresponding to the finster-defined enumeration value provided
        /// </summary>
        /// <param name="type">An enumeration value from the finster spec</param>
        /// <returns>An enumeration value from PowerPoint's Interop</returns>
        public static powerpoint.PpParagraphAlignment Convert(TableCellHorizontalAlignment type)
        {
            // Values missing from the map fall back to ppAlignLeft instead of throwing. This
            // covers new finster values and out-of-range casts.
            return !_map.ContainsKey(type)
                ? powerpoint.PpParagraphAlignment.ppAlignLeft
                : _map[type];
        }

        /// <summary>
        /// Returns a finster enumeration value corresponding to the PowerPoint-defined enumeration value provided
        /// </summary>
        /// <param name="type">An enumeration value from PowerPoint's Interop</param>
        /// <returns>An enumeration value from the finster spec</returns>
        public static TableCellHorizontalAlignment Convert(powerpoint.PpParagraphAlignment type)
        {
            // Both justify and distributed map to ppAlignJustify, so the reverse lookup cannot
            // round-trip. First returns whichever entry the dictionary enumerates first, and that
            // order is not guaranteed for Dictionary. Any PowerPoint value not in the map, such as
            // centred or distributed paragraph values, comes back as left.
            return _map.ContainsValue(type)
                ? _map.First(x => x.Value == type).Key
                : TableCellHorizontalAlignment.left;
        }
    }

    /// <summary>
    /// Defines how to convert text vertical alignment values between finster and PowerPoint
    /// </summary>
    internal class ConvertVerticalAlignment
    {
        /// <summary>
        /// Every finster entry should be matched to a PowerPoint entry
        /// </summary>
        private static readonly Dictionary<TableCellVerticalAlignment, MsoVerticalAnchor>
            _map = new Dictionary<TableCellVerticalAlignment, MsoVerticalAnchor>
            {
                { TableCellVerticalAlignment.top, MsoVerticalAnchor.msoAnchorTop },
                { TableCellVerticalAlignment.middle, MsoVerticalAnchor.msoAnchorMiddle },
                { TableCellVerticalAlignment.bottom, MsoVerticalAnchor.msoAnchorBottom },
            };

        /// <summary>
        /// Returns a PowerPoint enumeration value corresponding to the finster-defined enumeration value provided
        /// </summary>
        /// <param name="type">An enumeration value from the finster spec</param>
        /// <returns>An enumeration value from PowerPoint's Interop</returns>
        public static MsoVerticalAnchor Convert(TableCellVerticalAlignment type)
        {
            // Unmapped finster values default to msoAnchorMiddle, so a cell with no known anchor
            // is centred vertically.
            return !_map.ContainsKey(type)
                ? MsoVerticalAnchor.msoAnchorMiddle
                : _map[type];
        }

        /// <summary>
        /// Returns a finster enumeration value corresponding to the PowerPoint-defined enumeration value provided
        /// </summary>
        /// <param name="type">An enumeration value from PowerPoint's Interop</param>
        /// <returns>An enumeration value from the finster spec</returns>
        public static TableCellVerticalAlignment Convert(MsoVerticalAnchor type)
        {
            // The map is one-to-one, so the reverse lookup is unambiguous. Unmapped anchors, such
            // as the baseline or mixed anchors, come back as middle, which matches the forward
            // default.
            return _map.ContainsValue(type)
                ? _map.First(x => x.Value == type).Key
                : TableCellVerticalAlignment.middle;
        }
    }
}
