using System.Collections.Generic;
using System.Drawing;
using EvtaTra.Utilities;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Model.General
{
    public class BorderFillColor
    {
        /// <summary>
        /// Which color category does this belong to - used to identify in settings
        /// </summary>
        private enum ColorType
        {
            Selection,
            Highlight,
            TableHighlight,
            Hover,
            SearchResult,
            ActiveSearchResult
        }

        /// <summary>
        /// class for dealing the get/set HTML strings to settings
        /// </summary>
        private static class ColorSettings
        {
            private const string PdfColorSettingPath = "RalroMex/SourceDocumentManager/Pdf";
            
            /// <summary>
            /// The setting name is the enum name plus "Color", so Hover reads "HoverColor".
            /// </summary>
            private static string GetSettingName(ColorType name)
            {
                return $"{name}Color";
            }

            /// <summary>
            /// Get a color from settings
            /// </summary>
            /// <returns>null if getting color or loading was impossible (i.e. setting does not exist)</returns>
            public static BorderFillColor GetColor(ColorType name, bool isBorderOnlyColor = false)
            {
                try
                {
                    // The cache is never written in the shown code, so every call goes on to read
                    // the settings.
                    if (_colors.TryGetValue(name, out var color))
                        return color;

                    string settingName = GetSettingName(name);
                    var htmlColor = SettingsWrapper.Online.GetStringValue(PdfColorSettingPath, settingName);

                    // no color saved
                    if (htmlColor == null)
                        return null;

                    // FromHtml throws on an unparseable string; the catch then returns null, so
                    // the built-in default is used.
                    Color loadedColor = ColorTranslator.FromHtml(htmlColor);
                    // A loaded colour keeps the alpha from the stored string. The default
                    // opacities below apply only when no setting exists.
                    var colorToReturn = isBorderOnlyColor ? 
                                        new BorderOnlyColor(loadedColor) as BorderFillColor :
                                        new FillOnlyColor(loadedColor);
                    return colorToReturn;
                }
                catch (System.Exception e)
                {
                    Logger.LogError($"Getting PDF color setting for {name} failed", e);
                    return null;
                }
            }

            private static Dictionary<ColorType, FillOnlyColor> _colors = new Dictionary<ColorType, FillOnlyColor>();
        }

        public const float BorderWidth = 1.0f;

        public readonly Color BorderColor;
        public readonly Color FillColor;

        public BorderFillColor(Color borderColor, Color fillColor)
        {
            BorderColor = borderColor;
            FillColor = fillColor;
        }

        public override bool Equals(object obj)
        {
            if (obj == null || GetType() != obj.GetType())
                return false;

            BorderFillColor castedObj = obj as BorderFillColor;
            if (castedObj != null)
                return castedObj.BorderColor.Equals(BorderColor) &&
                       castedObj.FillColor.Equals(FillColor);

            return false;
        }

        public override int GetHashCode()
        {
            int hash = 0;
            // XOR makes the hash symmetric, so swapping the border and fill colours gives the same
            // hash; Equals still tells them apart.
            hash = hash ^ BorderColor.GetHashCode() ^ FillColor.GetHashCode();
            return hash;
        }

        private static int Opacity(int percent)
        {
            // This maps a percentage to an alpha byte, truncating the result. 25 becomes 63, 50
            // becomes 127, and 100 becomes 255.
            return (int)(percent / 100d * 255d);
        }

        // colors 
        private static Color Green3 = Color.FromArgb(51, 153, 0);
        private static Color Blue1 = Color.FromArgb(0, 174, 239);
        private static Color Purple2 = Color.FromArgb(154, 51, 102);
        private static Color Yellow1 = Color.FromArgb(255, 255, 0);
        private static Color Orange1 = Color.FromArgb(255, 153, 0);

        /// 'styles' next - if not overriden in settings each style has default color and default transparancy. 

        // style of the target highlight and the last selected highlight
        public static BorderFillColor SelectionColor = ColorSettings.GetColor(ColorType.Selection) ?? new FillOnlyColor(Green3, Opacity(25));

        // style of highlights of a section/block (table, paragraph) - outlining the section/block
        public static BorderFillColor HighlightColor = ColorSettings.GetColor(ColorType.Highlight) ?? new FillOnlyColor(Blue1, Opacity(25));

        // style of a (cell or row or column) that is highlighted within a table (note that this doesn't depend on expanded tables/focused-mode)
        public static readonly BorderFillColor TableHighlightColor = ColorSettings.GetColor(ColorType.TableHighlight, true) ?? new BorderOnlyColor(Blue1);

        // style of targets that are on hover
        public static BorderFillColor HoverColor = ColorSettings.GetColor(ColorType.Hover) ?? new FillOnlyColor(Purple2, Opacity(25));

        // style of search results and active search results - taken from PDF 
        public static readonly BorderFillColor SearchResultColor = ColorSettings.GetColor(ColorType.SearchResult) ?? new FillOnlyColor(Yellow1, Opacity(50));
        public static readonly BorderFillColor ActiveSearchResultColor = ColorSettings.GetColor(ColorType.ActiveSearchResult) ?? new FillOnlyColor(Orange1, Opacity(50));

        // these 3 colors don't depend/identify styles - you can derive the style from them, as they were generated from a style

        // aliased to TableHighlightColor
        // this is used for drawing the lines around a row/cell/column within a table
        public static readonly BorderFillColor SelectionRectColor = TableHighlightColor;

        // used for drawing expanded on expanded tables (no-fill, just border)
        public static readonly BorderFillColor ExpandedRectColor = new BorderOnlyColor(Color.OrangeRed);

        // used for searching highlights lines from search results (no-fill, just border)
        public static readonly BorderFillColor HighlightAllLinesColor = new BorderOnlyColor(Color.Goldenrod);
    };
}
