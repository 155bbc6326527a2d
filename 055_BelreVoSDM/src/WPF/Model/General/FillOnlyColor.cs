/*
 * Makes a fill-only color with a transparent border; the second constructor sets the alpha, for
 * example 63 from Opacity(25).
 */
using System.Windows.Media;

namespace BelreVo.SDM.WPF.Model.General
{
    public class FillOnlyColor : BorderFillColor
    {
        public FillOnlyColor(System.Drawing.Color color) : base(System.Drawing.Color.Transparent, color)
        { }

        public FillOnlyColor(System.Drawing.Color color, int transparency) : this(System.Drawing.Color.FromArgb(transparency, color))
        { }
    }
}
