using System;
using DMLinkLibB;

namespace BelreVo.SDM.BeldeRix
{
    /// <summary>
    ///     Wraps IDMTableCellTextRange object for COM interop for:
    ///     OutputBox.CellTextRange where SDM presumably sets the cell source and TextRange
    ///         based on it's strict methods of searching (IE - SrcDocLib.dll)
    /// </summary>
    public class DMTextRange : IDMTableCellTextRange, IDisposable
    {
        /// <summary>
        /// Holds only the text; the range has no position, so linking and character moves are
        /// answered with fixed values below.
        /// </summary>
        public DMTextRange(string textStr)
        {
            InnerText = textStr;
        }

        public string InnerText { get; set; }

        public bool CanLinkToSource => true;

        public string RowContext => "";

        public string Firstchar => "";

        public string LastChar => "";

        /// <summary>
        ///     IDMTableCellTextRange.ParentCell
        /// </summary>
        public iDMTableCell ParentCell { get; set; }

        public TextRangeScriptInfo TrimRangeScripts()
        {
            return default(TextRangeScriptInfo);
        }

        public void TrimSpaces()
        {
        }

        public string Text
        {
            get
            {
                // Null and empty both come back as string.Empty, so callers never get null from
                // Text.
                if (!string.IsNullOrEmpty(InnerText))
                    return InnerText;

                return string.Empty;
            }
        }

        /// <summary>
        ///     IDMTableCellTextRange.MoveEndChar
        /// </summary>
        public int MoveEndChar(int count)
        {
            // The range cannot move, so zero characters moved is reported for any count.
            return 0;
        }

        /// <summary>
        ///     IDMTableCellTextRange.MoveStartChar
        /// </summary>
        public int MoveStartChar(int count)
        {
            return 0;
        }

        void IDisposable.Dispose()
        {
            // Only the text is dropped; ParentCell keeps whatever cell was assigned.
            InnerText = null;
        }
    }
}
