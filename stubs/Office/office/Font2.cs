// Stands in for Office: the font of a range of text (or of a bullet), and the class behind it. A property of a
// range whose characters differ reads as mixed (the first character's value, where there is no mixed value);
// setting it sets every character of the range.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    /// <summary>
    /// Office's Font2 also has members such as Line, Reflection, Spacing and Kerning, which this
    /// interface lacks. The class adds Color, which Office's Font2 does not have. Color and
    /// Fill.ForeColor both write through the range's shared font states, so both change the same
    /// characters.
    /// </summary>
    [ComImport, Guid("5E3449DE-0150-4E8E-92CC-633CF9DAB77E"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface Font2 : _IMsoDispObj
    {
        string Name { get; set; }
        string NameFarEast { get; set; }
        string NameComplexScript { get; set; }
        float Size { get; set; }
        MsoTriState Bold { get; set; }
        MsoTriState Italic { get; set; }
        MsoTriState Subscript { get; set; }
        MsoTriState Superscript { get; set; }
        MsoTriState StrikeThrough { get; set; }
        MsoTriState DoubleStrikeThrough { get; set; }
        MsoTriState Allcaps { get; set; }
        MsoTriState Smallcaps { get; set; }
        MsoTextUnderlineType UnderlineStyle { get; set; }

        /// <summary>The text's fill: its ForeColor is the colour of the text.</summary>
        FillFormat Fill { get; }

        ColorFormat UnderlineColor { get; }
        ColorFormat Highlight { get; }
        GlowFormat Glow { get; }
        ShadowFormat Shadow { get; }
    }

    public class Font2Class : Font2
    {
        private readonly Func<IList<FontState>> _states;
        private readonly Action<Action<FontState>> _change;
        private readonly Func<MsoThemeColorIndex, int?> _theme;

        /// <summary>The font of the characters of a range (0-based start).</summary>
        public Font2Class(TextStore store, int start, int length)
            : this(() => store.Length == 0 ? new[] { store.DefaultFont } : Enumerable.Range(start, Math.Max(1, length)).Select(store.FontAt).ToArray(),
                   change => store.SetFont(start, length, change), store.Theme)
        {
        }

        /// <summary>A font of its own, such as a bullet's; replace keeps each changed copy.</summary>
        public Font2Class(FontState font, Action<FontState> replace)
            : this(() => new[] { font }, change => { font = font.Clone(); change(font); replace(font); }, null)
        {
        }

        public Font2Class(Func<IList<FontState>> states, Action<Action<FontState>> change, Func<MsoThemeColorIndex, int?> theme)
        {
            _states = states;
            _change = change;
            _theme = theme;
        }

        internal FontState First => _states()[0];

        private T Read<T>(Func<FontState, T> get) => get(First);

        private MsoTriState Tri(Func<FontState, bool> get)
        {
            var states = _states();
            bool first = get(states[0]);
            if (states.Any(s => get(s) != first))
                return MsoTriState.msoTriStateMixed;
            return first ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        }

        private void Set(Action<FontState> change) => _change(change);

        private static bool On(MsoTriState value) => value == MsoTriState.msoTrue || value == MsoTriState.msoCTrue;

        public string Name { get => Read(f => f.Name); set => Set(f => f.Name = value); }
        public string NameFarEast { get => Read(f => f.NameFarEast); set => Set(f => f.NameFarEast = value); }
        public string NameComplexScript { get => Read(f => f.NameComplexScript); set => Set(f => f.NameComplexScript = value); }
        public float Size { get => Read(f => f.Size); set => Set(f => f.Size = value); }
        public MsoTriState Bold { get => Tri(f => f.Bold); set => Set(f => f.Bold = On(value)); }
        public MsoTriState Italic { get => Tri(f => f.Italic); set => Set(f => f.Italic = On(value)); }
        public MsoTriState Subscript { get => Tri(f => f.Subscript); set => Set(f => { f.Subscript = On(value); f.Superscript &= !f.Subscript; }); }
        public MsoTriState Superscript { get => Tri(f => f.Superscript); set => Set(f => { f.Superscript = On(value); f.Subscript &= !f.Superscript; }); }
        public MsoTriState StrikeThrough { get => Tri(f => f.StrikeThrough); set => Set(f => f.StrikeThrough = On(value)); }
        public MsoTriState DoubleStrikeThrough { get => Tri(f => f.DoubleStrikeThrough); set => Set(f => f.DoubleStrikeThrough = On(value)); }
        public MsoTriState Allcaps { get => Tri(f => f.Allcaps); set => Set(f => f.Allcaps = On(value)); }
        public MsoTriState Smallcaps { get => Tri(f => f.Smallcaps); set => Set(f => f.Smallcaps = On(value)); }
        public MsoTriState Embedded => Tri(f => f.Embedded);

        public MsoTextUnderlineType UnderlineStyle
        {
            get
            {
                var states = _states();
                return states.Any(s => s.Underline != states[0].Underline) ? MsoTextUnderlineType.msoUnderlineMixed : states[0].Underline;
            }
            set => Set(f => f.Underline = value);
        }

        public MsoLanguageID LanguageID { get => Read(f => f.LanguageID); set => Set(f => f.LanguageID = value); }

        /// <summary>The colour of the text.</summary>
        public TextColorClass Color => new TextColorClass(_states, _change, _theme);

        /// <summary>
        /// Each read builds a new fill around the text colour. A setting such as Fill.Transparency
        /// or Fill.Visible is therefore lost on the next read, whereas Office keeps it on the text.
        /// </summary>
        public FillFormat Fill => new FillFormatClass(Color);
        /// <summary>
        /// UnderlineColor, Highlight, Glow and Shadow live only on the first character's state.
        /// Changing them on a longer range leaves the other characters as they were, unlike Office,
        /// which formats the whole range.
        /// </summary>
        public ColorFormat UnderlineColor => First.UnderlineColor ?? (First.UnderlineColor = new ColorFormatClass(0, _theme));
        public ColorFormat Highlight => First.Highlight ?? (First.Highlight = new ColorFormatClass(0xFFFFFF, _theme));
        public GlowFormat Glow => First.Glow ?? (First.Glow = new GlowFormatClass(_theme));
        public ShadowFormat Shadow => First.Shadow ?? (First.Shadow = new ShadowFormatClass(_theme) { Visible = MsoTriState.msoFalse });
    }

    /// <summary>The colour of the characters of a range.</summary>
    public class TextColorClass : ColorFormat
    {
        private readonly Func<IList<FontState>> _states;
        private readonly Action<Action<FontState>> _change;
        private readonly Func<MsoThemeColorIndex, int?> _theme;

        public TextColorClass(Func<IList<FontState>> states, Action<Action<FontState>> change, Func<MsoThemeColorIndex, int?> theme)
        {
            _states = states;
            _change = change;
            _theme = theme;
        }

        protected TextColorClass(TextColorClass other) : this(other._states, other._change, other._theme)
        {
        }

        private FontState First => _states()[0];

        public int RGB
        {
            get => First.ThemeColor != MsoThemeColorIndex.msoNotThemeColor && _theme?.Invoke(First.ThemeColor) is int rgb ? rgb : First.Rgb;
            set => _change(f => { f.Rgb = value; f.ThemeColor = MsoThemeColorIndex.msoNotThemeColor; });
        }

        public MsoColorType Type => First.ThemeColor == MsoThemeColorIndex.msoNotThemeColor ? MsoColorType.msoColorTypeRGB : MsoColorType.msoColorTypeScheme;

        public MsoThemeColorIndex ObjectThemeColor
        {
            get => First.ThemeColor;
            set => _change(f => f.ThemeColor = value);
        }

        public float TintAndShade { get; set; }
        public float Brightness { get; set; }
    }
}
