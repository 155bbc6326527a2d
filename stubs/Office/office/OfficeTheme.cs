// Stands in for Office: the theme of a slide master (its colours and fonts), and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    /// <summary>
    /// Office's OfficeTheme also has ThemeEffectScheme, which this interface lacks. Resolve belongs
    /// only to the class and has no counterpart on Office's theme. It gives null for any index
    /// outside its cases, such as msoThemeColorMixed.
    /// </summary>
    [ComImport, Guid("8A1C7E43-0B5D-4F9A-B2C6-D3E41F7A9058"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface OfficeTheme : _IMsoDispObj
    {
        ThemeColorScheme ThemeColorScheme { get; }
        ThemeFontScheme ThemeFontScheme { get; }
    }

    public class OfficeThemeClass : OfficeTheme
    {
        public ThemeColorScheme ThemeColorScheme { get; } = new ThemeColorSchemeClass();
        public ThemeFontScheme ThemeFontScheme { get; } = new ThemeFontSchemeClass();

        /// <summary>The RGB value of a theme colour as text and shapes name it (Text1 is Dark1, Background1
        /// Light1, Text2 Dark2, Background2 Light2); null for no theme colour.</summary>
        public int? Resolve(MsoThemeColorIndex color)
        {
            MsoThemeColorSchemeIndex index;
            switch (color)
            {
                case MsoThemeColorIndex.msoThemeColorDark1:
                case MsoThemeColorIndex.msoThemeColorText1: index = MsoThemeColorSchemeIndex.msoThemeDark1; break;
                case MsoThemeColorIndex.msoThemeColorLight1:
                case MsoThemeColorIndex.msoThemeColorBackground1: index = MsoThemeColorSchemeIndex.msoThemeLight1; break;
                case MsoThemeColorIndex.msoThemeColorDark2:
                case MsoThemeColorIndex.msoThemeColorText2: index = MsoThemeColorSchemeIndex.msoThemeDark2; break;
                case MsoThemeColorIndex.msoThemeColorLight2:
                case MsoThemeColorIndex.msoThemeColorBackground2: index = MsoThemeColorSchemeIndex.msoThemeLight2; break;
                case MsoThemeColorIndex.msoThemeColorAccent1: index = MsoThemeColorSchemeIndex.msoThemeAccent1; break;
                case MsoThemeColorIndex.msoThemeColorAccent2: index = MsoThemeColorSchemeIndex.msoThemeAccent2; break;
                case MsoThemeColorIndex.msoThemeColorAccent3: index = MsoThemeColorSchemeIndex.msoThemeAccent3; break;
                case MsoThemeColorIndex.msoThemeColorAccent4: index = MsoThemeColorSchemeIndex.msoThemeAccent4; break;
                case MsoThemeColorIndex.msoThemeColorAccent5: index = MsoThemeColorSchemeIndex.msoThemeAccent5; break;
                case MsoThemeColorIndex.msoThemeColorAccent6: index = MsoThemeColorSchemeIndex.msoThemeAccent6; break;
                case MsoThemeColorIndex.msoThemeColorHyperlink: index = MsoThemeColorSchemeIndex.msoThemeHyperlink; break;
                case MsoThemeColorIndex.msoThemeColorFollowedHyperlink: index = MsoThemeColorSchemeIndex.msoThemeFollowedHyperlink; break;
                default: return null;
            }
            return ThemeColorScheme.Colors(index).RGB;
        }
    }
}
