using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Reads the clipboard's text as a spreadsheet or a grid copies it: one row a line, its cells
    /// separated by tabs.
    /// </summary>
    internal static class ClipboardHelper
    {
        public static List<string[]> ParseClipboardData()
        {
            string text = Clipboard.GetText(TextDataFormat.UnicodeText) ?? string.Empty;
            List<string> rows = text.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None).ToList();

            // A copied block ends with a line break: the empty text after it is no row.
            if (rows.Count > 0 && rows[rows.Count - 1].Length == 0)
            {
                rows.RemoveAt(rows.Count - 1);
            }

            return rows.Select(row => row.Split('\t')).ToList();
        }
    }
}
