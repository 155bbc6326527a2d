// Stands in for Office: a colour, as fills, lines, fonts and effects hold it. The interface is 061's copy
// (src/Microsoft/Office/Core/ColorFormat.Interop.cs); this is the class behind it.
using System;

namespace Microsoft.Office.Core
{
    public class ColorFormatClass : ColorFormat
    {
        private int _rgb;
        private MsoThemeColorIndex _themeColor;
        private readonly Func<MsoThemeColorIndex, int?> _theme;

        /// <summary>A colour; theme gives the RGB value of a theme colour, where the colour belongs to a presentation.</summary>
        public ColorFormatClass(int rgb = 0, Func<MsoThemeColorIndex, int?> theme = null)
        {
            _rgb = rgb;
            _theme = theme;
        }

        /// <summary>Setting an RGB value makes the colour an RGB colour, no theme colour any more.</summary>
        public int RGB
        {
            get => _themeColor != MsoThemeColorIndex.msoNotThemeColor && _theme?.Invoke(_themeColor) is int rgb ? rgb : _rgb;
            set
            {
                _rgb = value;
                _themeColor = MsoThemeColorIndex.msoNotThemeColor;
            }
        }

        public MsoColorType Type => _themeColor == MsoThemeColorIndex.msoNotThemeColor ? MsoColorType.msoColorTypeRGB : MsoColorType.msoColorTypeScheme;

        public MsoThemeColorIndex ObjectThemeColor
        {
            get => _themeColor;
            set => _themeColor = value;
        }

        public float TintAndShade { get; set; }
        public float Brightness { get; set; }
    }
}
