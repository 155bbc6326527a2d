/*
 * Event payload naming the text range whose entity mapping changed, as raised by
 * EntityTextRangeMap.
 */
using System;
namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    public class TextRangeUpdateEventArgs : EventArgs
    {
        public TextRange Range { get; private set; }

        public TextRangeUpdateEventArgs(TextRange range)
        {
            Range = range;
        }
    }
}
