// Stands in for Office: the twelve colours of a theme, and the class behind it. A new theme has a plain palette of
// the stand-in's own: black and white, greys, six accents and link colours.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("2F6B8C1D-94E3-4A7B-8D05-C6E19A3B7F42"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ThemeColorScheme : _IMsoDispObj
    {
        ThemeColor Colors(MsoThemeColorSchemeIndex Index);
    }

    [ComImport, Guid("B4D92A6E-17C8-4E35-9F0A-3E5C7D8B1A26"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ThemeColor : _IMsoDispObj
    {
        /// <summary>The colour as an OLE value: red + 256 * green + 65536 * blue.</summary>
        int RGB { get; set; }
    }

    public class ThemeColorSchemeClass : ThemeColorScheme
    {
        private readonly ThemeColorClass[] _colors =
        {
            new ThemeColorClass(0x000000), new ThemeColorClass(0xFFFFFF), new ThemeColorClass(0x404040), new ThemeColorClass(0xE0E0E0),
            new ThemeColorClass(0xC06000), new ThemeColorClass(0x0060C0), new ThemeColorClass(0x40A040), new ThemeColorClass(0x00C0F0),
            new ThemeColorClass(0xA04080), new ThemeColorClass(0x808000), new ThemeColorClass(0xFF0000), new ThemeColorClass(0x800080)
        };

        /// <summary>Dark1, Light1, Dark2, Light2, Accent1 to Accent6, Hyperlink, FollowedHyperlink, in that order.</summary>
        public ThemeColor Colors(MsoThemeColorSchemeIndex Index)
        {
            switch (Index)
            {
                case MsoThemeColorSchemeIndex.msoThemeDark1: return _colors[0];
                case MsoThemeColorSchemeIndex.msoThemeLight1: return _colors[1];
                case MsoThemeColorSchemeIndex.msoThemeDark2: return _colors[2];
                case MsoThemeColorSchemeIndex.msoThemeLight2: return _colors[3];
                case MsoThemeColorSchemeIndex.msoThemeAccent1: return _colors[4];
                case MsoThemeColorSchemeIndex.msoThemeAccent2: return _colors[5];
                case MsoThemeColorSchemeIndex.msoThemeAccent3: return _colors[6];
                case MsoThemeColorSchemeIndex.msoThemeAccent4: return _colors[7];
                case MsoThemeColorSchemeIndex.msoThemeAccent5: return _colors[8];
                case MsoThemeColorSchemeIndex.msoThemeAccent6: return _colors[9];
                case MsoThemeColorSchemeIndex.msoThemeHyperlink: return _colors[10];
                case MsoThemeColorSchemeIndex.msoThemeFollowedHyperlink: return _colors[11];
                default: throw new COMException("No theme colour " + Index + ".");
            }
        }
    }

    public class ThemeColorClass : ThemeColor
    {
        public ThemeColorClass(int rgb)
        {
            RGB = rgb;
        }

        public int RGB { get; set; }
    }
}
