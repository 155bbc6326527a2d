using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Represents fill color for a series. Used with <see cref="SeriesInfo"/>.
    /// </summary>
    public class SeriesFillColorInfo
    {
        /// <summary>
        /// Immutable; instances come only from the two factory methods.
        /// </summary>
        private readonly bool _fillEnabled;
        private readonly Color _fillColor;

        /// <summary>
        /// The class ID.
        /// </summary>
        public const string Id = "SeriesFillColorInfo";

        /// <summary>
        /// Whether to show a fill. The default value is <see langword="true"/>.
        /// </summary>
        public bool FillEnabled
        {
            get { return _fillEnabled; }
        }

        /// <summary>
        /// The color. The default value for this is usually one of the colors from the style set.
        /// </summary>
        public Color FillColor
        {
            get { return _fillColor; }
        }

        private SeriesFillColorInfo(bool fillEnabled, Color fillColor)
        {
            _fillEnabled = fillEnabled;
            _fillColor = fillColor;
        }

        /// <summary>
        /// Creates a configuration having a <see cref="FillColor"/> given by the <paramref name="color"/> parameter.
        /// </summary>
        /// <param name="color"></param>
        /// <returns></returns>
        public static SeriesFillColorInfo CreateFromColor(Color color)
        {
            // A colour implies the fill is shown.
            return new SeriesFillColorInfo(true, color);
        }

        /// <summary>
        /// Creates a configuration with <see cref="FillEnabled"/> as <see langword="false"/>.
        /// </summary>
        /// <returns></returns>
        public static SeriesFillColorInfo CreateFromDisabled()
        {
            // Black is only a placeholder; FillColor has no meaning while FillEnabled is false.
            return new SeriesFillColorInfo(false, Colors.Black);
        }
    }
}
