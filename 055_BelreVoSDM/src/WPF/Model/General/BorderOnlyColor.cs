/*
 * Sets the given color as the border over a transparent fill, so only the outline is drawn.
 */
using System.Windows.Media;

namespace BelreVo.SDM.WPF.Model.General
{
    public class BorderOnlyColor : BorderFillColor
    {
        public BorderOnlyColor(System.Drawing.Color color) : base(color, System.Drawing.Color.Transparent)
        { }
    }
}
