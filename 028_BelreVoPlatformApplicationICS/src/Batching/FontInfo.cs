using System;
using System.Text;
using System.Windows;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Serialization;
using BelreVo.Platform.Application.ICS.Utilities;
using JetBrains.Annotations;
using Newtonsoft.Json;
using log4net;

namespace BelreVo.Platform.Application.ICS.Batching
{
    /// <summary>
    /// Font infor for a heading
    /// </summary>
    /// <remarks>
    /// Equality for page info is determined by all the individual properties, NOT by reference.
    /// 
    /// The remainder of batch options is always cloned so if a reference type is part of batch
    /// options then it always points to different values than the latest.  In other words,
    /// BatchOptions created a moment ago will never have the same object references as BatchOptions
    /// created currently.
    /// 
    /// This goes against normal reference equality so is special cased here.  This assumption might
    /// need to change in the future,  but currently references of properties are never compared and
    /// external consumers of BatchOptions that mutate reference type properties would break this assumption.
    /// </remarks>
    [JsonObject(MemberSerialization.OptIn)]
    public class FontInfo : IEquatable<FontInfo>
    {
        private readonly static ILog Log = LogManager.GetLogger(typeof(FontInfo));

        /// <summary>
        /// Create a font for windows forms
        /// </summary>
        /// <param name="fontInfo"></param>
        /// <returns></returns>
        [NotNull]
        public static System.Drawing.Font CreateDrawingFont([NotNull] FontInfo fontInfo)
        {
            if (null == fontInfo)
            {
                throw new ArgumentNullException("fontInfo");
            }
            // Family.Source is the name the WPF family was built from, and that name is passed to
            // System.Drawing.
            string fontName = fontInfo.Family.Source;
            float fontSize = NaConvert.Convert<float>(fontInfo.Size);
            System.Drawing.FontStyle styles = System.Drawing.FontStyle.Regular;
            // Only exact Bold maps to the Drawing Bold style; other heavy weights such as SemiBold
            // or Black come out as Regular.
            if (System.Windows.FontWeights.Bold == fontInfo.Weight)
            {
                styles |= System.Drawing.FontStyle.Bold;
            }
            if (fontInfo.IsItalic)
            {
                styles |= System.Drawing.FontStyle.Italic;
            }
            if (fontInfo.IsUnderline)
            {
                styles |= System.Drawing.FontStyle.Underline;
            }
            if (fontInfo.IsStrikeout)
            {
                styles |= System.Drawing.FontStyle.Strikeout;
            }

            try
            {
                // System.Drawing throws ArgumentException when the family does not support the
                // requested style, for example a font that has no italic face.
                return new System.Drawing.Font(fontName, fontSize, styles);
            }
            catch (ArgumentException exception)
            {
                Log.Error(fontName + " is not compitable with " + styles.ToString(), exception);
                // On failure the shared system default font is returned instead of throwing, so
                // the styling requested is lost; the failure is logged.
                return System.Drawing.SystemFonts.DefaultFont;
            }
        }

        /// <summary>
        /// Create a font info class out of a windows forms font
        /// </summary>
        /// <param name="drawingFont"></param>
        /// <returns></returns>
        [NotNull]
        public static FontInfo CreateFromDrawingFont([NotNull] System.Drawing.Font drawingFont)
        {
            if (null == drawingFont)
            {
                throw new ArgumentNullException("drawingFont");
            }
            // Only the family name carries over; a WPF FontFamily built from a name resolves to
            // the installed font of that name.
            var fontFamily = new System.Windows.Media.FontFamily(drawingFont.FontFamily.Name);
            double fontSize = NaConvert.Convert<double>(drawingFont.Size);
            FontWeight weight = FontWeights.Normal;
            if (drawingFont.Bold)
            {
                weight = FontWeights.Bold;
            }
            FontStyle style = FontStyles.Normal;
            if (drawingFont.Italic)
            {
                style = FontStyles.Italic;
            }
            System.Collections.Generic.HashSet<TextDecorationLocation> decorations = new System.Collections.Generic.HashSet<TextDecorationLocation>();
            if (drawingFont.Underline)
            {
                decorations.Add(TextDecorationLocation.Underline);
            }
            if (drawingFont.Strikeout)
            {
                decorations.Add(TextDecorationLocation.Strikethrough);
            }
            // Size is set last through its setter, which also recalculates Height from the family.
            return new FontInfo(fontFamily)
            {
                Weight = weight,
                TextDecorations = decorations, 
                Style = style,
                Size = fontSize
            };
        }

        /// <summary>
        /// Size stores the value and recomputes Height, so Height always tracks Size for the
        /// current family.
        /// </summary>
        private double _size;

        /// <summary>
        /// Describes the font family of the heading
        /// </summary>
        [JsonProperty("Face")]
        [JsonConverter(typeof(FontFamilyJsonConverter))]
        public System.Windows.Media.FontFamily Family
        {
            get;
            private set;
        }

        /// <summary>
        /// font weight of the heading per the WPF library
        /// </summary>
        [JsonProperty("Weight")]
        [JsonConverter(typeof(FontWeightJsonConverter))]
        public System.Windows.FontWeight Weight
        {
            get;
            set;
        }

        /// <summary>
        /// On screen size of the font in pixels, use size to set this.
        /// </summary>
        [JsonProperty("Height")]
        public double Height
        {
            get;
            private set;
        }

        /// <summary>
        /// Font color per the WPF library
        /// </summary>
        [JsonProperty("FontColor")]
        [JsonConverter(typeof(ColorJsonConverter))]
        public System.Windows.Media.Color Color
        {
            get;
            set;
        }

        public System.Collections.Generic.HashSet<TextDecorationLocation> TextDecorations
        {
            get;
            set;
        }

        /// <summary>
        /// Font style per WPF library
        /// </summary>
        /// <remarks>
        /// Not mapped to a separate boolean,  so not serializable without mapping
        /// </remarks>
        public System.Windows.FontStyle Style
        {
            get;
            set;
        }

        /// <summary>
        /// Size of the font in points
        /// </summary>
        /// <remarks>
        /// use this to set the width of the font
        /// </remarks>
        [JsonProperty("Width")]
        public double Size
        {
            get { return _size; }
            set
            {
                _size = value;
                // Height depends on Family.LineSpacing; for example, size 12 with a line spacing
                // of 1.15 gives a height of 13.8.
                Height = CalculateHeight();
            }
        }

        /// <summary>
        /// Return if the font is italic or not
        /// </summary>
        [JsonProperty("IsItalic")]
        public bool IsItalic { get { return System.Windows.FontStyles.Italic == Style; } }

        /// <summary>
        /// Return if the font is underlined or not
        /// </summary>
        [JsonProperty("IsUnderline")]
        public bool IsUnderline { get { return TextDecorations.Contains(TextDecorationLocation.Underline); } }

        /// <summary>
        /// Return if the font is strikeout or not
        /// </summary>
        [JsonProperty("IsStrikeout")]
        public bool IsStrikeout { get { return TextDecorations.Contains(TextDecorationLocation.Strikethrough); } }

        public FontInfo([NotNull]System.Windows.Media.FontFamily family)
        {
            //Default values
            if (null == family)
            {
                throw new ArgumentNullException("family");
            }

            Family = family;
            Weight = FontWeights.Normal;
            // Size is assigned after Family, because its setter reads Family.LineSpacing to work
            // out Height.
            Size = 12;
            Color = Colors.Black;
            // A non-null decoration set is needed because IsUnderline and IsStrikeout call
            // Contains on it.
            TextDecorations = new System.Collections.Generic.HashSet<TextDecorationLocation>();
            Style = FontStyles.Normal;
        }

        private double CalculateHeight()
        {
            return Size * Family.LineSpacing;
        }

        /// <summary>
        /// Creates a new COPY of a font info using a new instance
        /// </summary>
        /// <param name="info"></param>
        /// <returns></returns>
        public static FontInfo DeepCopy(FontInfo info)
        {
            if (null == info)
            {
                return null;
            }

            //NOTE - Due to immutability of the underlying WPF classes this is effectively deep copy,  so just set the fields.
            return new FontInfo(info.Family)
            {
                Weight = info.Weight,
                Color = info.Color,
                TextDecorations = new System.Collections.Generic.HashSet<TextDecorationLocation>(info.TextDecorations),
                Style = info.Style,
                Size = info.Size
            };
        }

        #region Equality operators and implementation

        public bool Equals(FontInfo other)
        {
            if (null == other)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Height is left out of the comparison because it is derived from Size and Family.
            // Decorations compare as sets, so order does not matter.
            return Family.Equals(other.Family) &&
                    Weight.Equals(other.Weight) &&
                    Size.Equals(other.Size) &&
                    Color.Equals(other.Color) &&
                    Style.Equals(other.Style) &&
                    TextDecorations.SetEquals(other.TextDecorations);
        }

        public override bool Equals(object other)
        {
            if (null == other)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            if (GetType() != other.GetType())
            {
                return false;
            }

            return Equals((FontInfo) other);
        }

        public override int GetHashCode()
        {
            // The hash uses Family alone, which is one of the compared fields, so equal fonts
            // always share a hash code.
            return Family.GetHashCode();
        }

        public override string ToString()
        {
            System.Diagnostics.Contracts.Contract.Ensures(System.Diagnostics.Contracts.Contract.Result<string>() != null);
            var sb = new StringBuilder();
            sb.AppendFormat("Family: {0}{1}", Family.ToString(), Environment.NewLine);
            sb.AppendFormat("Weight: {0}{1}", Weight.ToString(), Environment.NewLine);
            sb.AppendFormat("Size: {0}{1}", Size.ToString(), Environment.NewLine);
            sb.AppendFormat("Color: {0}{1}", Color.ToString(), Environment.NewLine);
            sb.AppendFormat("Style: {0}{1}", Style.ToString(), Environment.NewLine);
            sb.AppendLine("Text Decorations:");
            foreach(var textDecorationLocation in TextDecorations)
            {
                sb.AppendFormat("{0}{1}", textDecorationLocation.ToString(), Environment.NewLine);
            }
            return sb.ToString();
        }
        #endregion
    }
}
