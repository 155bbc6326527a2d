// Stands in for Office (Excel): the formats of a range's cells that 114's copies of Font, Interior and Border
// lack: bold and italic, theme colours and tints, fill patterns. Kept on each cell as RangeFormat keeps the
// others; gradient fills are not drawn, so a fill's Gradient refuses.
namespace Microsoft.Office.Interop.Excel
{
    public partial interface Font
    {
        object Bold { get; set; }
        object Italic { get; set; }
        object ThemeColor { get; set; }
        object ThemeFont { get; set; }
        object TintAndShade { get; set; }
    }

    public partial interface Interior
    {
        object Pattern { get; set; }
        object PatternColor { get; set; }
        object PatternColorIndex { get; set; }
        object PatternThemeColor { get; set; }
        object PatternTintAndShade { get; set; }
        object ThemeColor { get; set; }
        object TintAndShade { get; set; }

        /// <summary>The fill's gradient (a LinearGradient or RectangularGradient); the stand-in draws none.</summary>
        object Gradient { get; }
    }

    public partial interface Border
    {
        object TintAndShade { get; set; }
    }

    public partial interface Font
    {
        object OutlineFont { get; set; }
        object Shadow { get; set; }
    }

    public partial class FontClass
    {
        public object OutlineFont { get => _range.GetFormat("Font.OutlineFont") ?? (object)false; set => _range.SetFormat("Font.OutlineFont", value); }
        public object Shadow { get => _range.GetFormat("Font.Shadow") ?? (object)false; set => _range.SetFormat("Font.Shadow", value); }
        public object Bold { get => _range.GetFormat("Font.Bold") ?? (object)false; set => _range.SetFormat("Font.Bold", value); }
        public object Italic { get => _range.GetFormat("Font.Italic") ?? (object)false; set => _range.SetFormat("Font.Italic", value); }
        public object ThemeColor { get => _range.GetFormat("Font.ThemeColor"); set => _range.SetFormat("Font.ThemeColor", value); }
        public object ThemeFont { get => _range.GetFormat("Font.ThemeFont") ?? (object)(int)XlThemeFont.xlThemeFontNone; set => _range.SetFormat("Font.ThemeFont", value); }
        public object TintAndShade { get => _range.GetFormat("Font.TintAndShade") ?? (object)0.0; set => _range.SetFormat("Font.TintAndShade", value); }
    }

    public partial class InteriorClass
    {
        public object Pattern { get => _range.GetFormat("Interior.Pattern") ?? (object)(int)XlPattern.xlPatternNone; set => _range.SetFormat("Interior.Pattern", value); }
        public object PatternColor { get => _range.GetFormat("Interior.PatternColor") ?? (object)0.0; set => _range.SetFormat("Interior.PatternColor", value); }
        public object PatternColorIndex { get => _range.GetFormat("Interior.PatternColorIndex") ?? (object)(int)XlColorIndex.xlColorIndexAutomatic; set => _range.SetFormat("Interior.PatternColorIndex", value); }
        public object PatternThemeColor { get => _range.GetFormat("Interior.PatternThemeColor"); set => _range.SetFormat("Interior.PatternThemeColor", value); }
        public object PatternTintAndShade { get => _range.GetFormat("Interior.PatternTintAndShade") ?? (object)0.0; set => _range.SetFormat("Interior.PatternTintAndShade", value); }
        public object ThemeColor { get => _range.GetFormat("Interior.ThemeColor"); set => _range.SetFormat("Interior.ThemeColor", value); }
        public object TintAndShade { get => _range.GetFormat("Interior.TintAndShade") ?? (object)0.0; set => _range.SetFormat("Interior.TintAndShade", value); }
        /// <summary>
        /// Excel returns a LinearGradient or RectangularGradient when Pattern is
        /// xlPatternLinearGradient or xlPatternRectangularGradient; here every read throws, even
        /// after such a Pattern was set, since Pattern is only stored.
        /// </summary>
        public object Gradient => throw A1.Error("The stand-in fills cells with plain colours: there is no gradient.");
    }

    public partial class BorderClass
    {
        public object TintAndShade { get => _range.GetFormat(_prefix + "TintAndShade") ?? (object)0.0; set => _range.SetFormat(_prefix + "TintAndShade", value); }
    }
}
