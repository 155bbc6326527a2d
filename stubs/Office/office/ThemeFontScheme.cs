// Stands in for Office: the heading (major) and body (minor) fonts of a theme, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("6C3E9B27-A1F4-4D80-B7E5-0F2A8C4D9E13"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ThemeFontScheme : _IMsoDispObj
    {
        ThemeFonts MajorFont { get; }
        ThemeFonts MinorFont { get; }
    }

    [ComImport, Guid("D87A1F3C-5E29-4B6D-9C40-7A3B2E8F6D51"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ThemeFonts : _IMsoDispObj
    {
        /// <summary>The font for Latin, East Asian or complex-script text.</summary>
        ThemeFont Item(MsoFontLanguageIndex Index);
    }

    [ComImport, Guid("3B5F8D2A-6C71-4E94-A0B3-9D1E7C5F2A68"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ThemeFont : _IMsoDispObj
    {
        string Name { get; set; }
    }

    public class ThemeFontSchemeClass : ThemeFontScheme
    {
        /// <summary>
        /// Fixed to Calibri Light for headings and Calibri for body text, each with empty East
        /// Asian and complex-script names, whereas Office gives the fonts of the theme that the
        /// document uses.
        /// </summary>
        public ThemeFonts MajorFont { get; } = new ThemeFontsClass("Calibri Light");
        public ThemeFonts MinorFont { get; } = new ThemeFontsClass("Calibri");
    }

    public class ThemeFontsClass : ThemeFonts
    {
        private readonly ThemeFontClass _latin;
        private readonly ThemeFontClass _eastAsian = new ThemeFontClass("");
        private readonly ThemeFontClass _complexScript = new ThemeFontClass("");

        public ThemeFontsClass(string latin)
        {
            _latin = new ThemeFontClass(latin);
        }

        public ThemeFont Item(MsoFontLanguageIndex Index)
        {
            switch (Index)
            {
                case MsoFontLanguageIndex.msoThemeLatin: return _latin;
                case MsoFontLanguageIndex.msoThemeEastAsian: return _eastAsian;
                case MsoFontLanguageIndex.msoThemeComplexScript: return _complexScript;
                default: throw new COMException("No theme font " + Index + ".");
            }
        }
    }

    public class ThemeFontClass : ThemeFont
    {
        public ThemeFontClass(string name)
        {
            Name = name;
        }

        public string Name { get; set; }
    }
}
