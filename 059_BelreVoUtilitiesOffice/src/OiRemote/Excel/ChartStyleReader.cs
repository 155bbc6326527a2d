/*
 * Converts Excel chart formatting objects, reached through late-bound COM, into font, line, fill
 * and data-label models. Each reader returns null for a null node. Otherwise it builds a fresh
 * model and fills each property through TryRead, so a property that throws on read or cast keeps
 * its default while the others still load. ReadDataLabels reuses the font, fill and line readers
 * for its sub-objects, and every color goes through OleColorToHex.
 */
using System;
using System.Collections;
using System.Globalization;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.Utilities.Office.OiRemote.Excel
{
    /// <summary>
    /// Reads chart styling objects from Excel COM nodes into contract models.
    /// </summary>
    internal static class ChartStyleReader
    {
        /// <summary>
        /// Both the read and the assignment run inside the try, so assign runs only when read
        /// succeeds, and an exception from either one is swallowed.
        /// </summary>
        public static void TryRead<T>(Func<T> read, Action<T> assign)
        {
            try
            {
                assign(read());
            }
            catch
            {
                // Optional style property not supported on this configuration.
            }
        }

        /// <summary>
        /// An OLE color packs red in the low byte, then green, then blue. For example, 255
        /// (0x0000FF) gives r=255, g=0, b=0 and returns "#FF0000", while 0xFF0000 gives "#0000FF".
        /// </summary>
        internal static string OleColorToHex(int oleColor)
        {
            if (oleColor < 0)
            {
                return null; // xlColorIndex* sentinel value
            }

            int r = oleColor & 0xFF;
            int g = (oleColor >> 8) & 0xFF;
            int b = (oleColor >> 16) & 0xFF;
            return string.Format(CultureInfo.InvariantCulture, "#{0:X2}{1:X2}{2:X2}", r, g, b);
        }

        public static ChartFontInfo ReadFont(dynamic font)
        {
            if (font == null)
            {
                return null;
            }

            var info = new ChartFontInfo();
            TryRead(() => (string)font.Name, v => info.Name = v);
            TryRead(() => (double)font.Size, v => info.Size = v);
            TryRead(() => (bool)font.Bold, v => info.Bold = v);
            TryRead(() => (bool)font.Italic, v => info.Italic = v);
            // Any underline style other than none, such as single or double, maps to true.
            TryRead(() => (Microsoft.Office.Interop.Excel.XlUnderlineStyle)font.Underline != Microsoft.Office.Interop.Excel.XlUnderlineStyle.xlUnderlineStyleNone, v => info.Underline = v);
            // The color is read as a double and then truncated to int before conversion.
            TryRead(() => OleColorToHex((int)(double)font.Color), v => info.ColorRgb = v);
            return info;
        }

        public static ChartLineInfo ReadLine(dynamic line)
        {
            if (line == null)
            {
                return null;
            }

            var info = new ChartLineInfo();
            // Only msoTrue counts as visible, so every other tri-state value stores false.
            TryRead(() => (Microsoft.Office.Core.MsoTriState)line.Visible == Microsoft.Office.Core.MsoTriState.msoTrue, v => info.IsVisible = v);
            TryRead(() => OleColorToHex((int)line.ForeColor.RGB), v => info.ColorRgb = v);
            // A negative weight is not stored, so Weight keeps its default.
            TryRead(() => (float)line.Weight, v => { if (v >= 0) info.Weight = v; });
            TryRead(() => (Microsoft.Office.Core.MsoLineDashStyle)line.DashStyle, v =>
            {
                // A mixed dash style has no single value to report, so DashStyle keeps its
                // default.
                if (v != Microsoft.Office.Core.MsoLineDashStyle.msoLineDashStyleMixed)
                {
                    info.DashStyle = v;
                }
            });
            return info;
        }

        public static ChartFillInfo ReadFill(dynamic fill)
        {
            if (fill == null)
            {
                return null;
            }

            var info = new ChartFillInfo();
            TryRead(() => (Microsoft.Office.Core.MsoTriState)fill.Visible == Microsoft.Office.Core.MsoTriState.msoTrue, v => info.IsVisible = v);
            TryRead(() => OleColorToHex((int)fill.ForeColor.RGB), v => info.ColorRgb = v);
            return info;
        }

        public static ChartDataLabelsInfo ReadDataLabels(dynamic labels)
        {
            if (labels == null)
            {
                return null;
            }

            var info = new ChartDataLabelsInfo();
            // If reaching labels.Font or labels.Format throws, the nested reader never runs and
            // that sub-model stays unset. If the node itself is null, the nested reader returns
            // null and null is assigned.
            TryRead(() => ReadFont(labels.Font), v => info.Font = v);
            TryRead(() => ReadFill(labels.Format.Fill), v => info.Fill = v);
            TryRead(() => ReadLine(labels.Format.Line), v => info.Border = v);
            TryRead(() => (bool)labels.ShowValue, v => info.ShowValue = v);
            TryRead(() => (bool)labels.ShowCategoryName, v => info.ShowCategoryName = v);
            TryRead(() => (bool)labels.ShowSeriesName, v => info.ShowSeriesName = v);
            TryRead(() => (Microsoft.Office.Interop.Excel.XlDataLabelPosition)labels.Position, v => info.Position = v);
            TryRead(() => (string)labels.NumberFormat, v => info.NumberFormat = v);
            TryRead(() => (bool)labels.ShowBubbleSize, v => info.ShowBubbleSize = v);
            TryRead(() => (bool)labels.ShowPercentage, v => info.ShowPercentage = v);
            TryRead(() => (bool)labels.ShowLegendKey, v => info.ShowLegendKey = v);
            TryRead(() => {
                // The separator may come back as a non-string value, and "as string" turns that
                // into null instead of throwing.
                var sep = labels.Separator;
                return sep as string;
            }, v => info.Separator = v);
            // Single-label vs collection-of-labels differ; single leaf label exposes .Text.
            if (!(labels is System.Collections.IEnumerable))
            {
                TryRead(() => (string)labels.Text, v => info.Text = v);
            }
            return info;
        }
    }
}
