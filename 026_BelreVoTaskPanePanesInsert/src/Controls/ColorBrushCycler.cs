/*
 * Hands out solid color brushes in a repeating round-robin order from a list, red, green and blue
 * by default, and starts again at the first brush after Reset.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;


namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    public class ColorBrushCycler
    { 
        public ColorBrushCycler() : this(new List<SolidColorBrush>
        {
                new SolidColorBrush(Colors.Red),
                new SolidColorBrush(Colors.Green),
                new SolidColorBrush(Colors.Blue)
        }
        ) { }

        public ColorBrushCycler(List<SolidColorBrush> colors)
        {
            ColorCycle = colors;
            Reset();
        }

        public void Reset()
        {
            Index = 0;
        }

        public SolidColorBrush NextColor()
        {
            // The modulo wraps the growing index: with three brushes the fourth call reads 3 % 3 =
            // 0, and an empty list throws.
            return ColorCycle[Index++ % ColorCycle.Count];
        }

        private int Index { get; set; }

        private List<SolidColorBrush> ColorCycle { get; set; }    }
}
