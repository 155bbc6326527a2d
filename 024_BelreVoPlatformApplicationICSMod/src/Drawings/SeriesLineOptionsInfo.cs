/*
 * Immutable line settings for a series: a color option plus an integer width and style, where With
 * returns a copy that keeps any field left null.
 */
namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    using System.Diagnostics.Contracts;
    using ConfigurationOptions;

    public class SeriesLineOptionsInfo
    {
        private readonly SeriesColorInfo _lineColor;
        private readonly int _lineWidth;
        private readonly int _lineStyle;

        public SeriesColorInfo LineColor { get { return _lineColor; } }

        public int LineWidth { get { return _lineWidth; } }

        public int LineStyle { get { return _lineStyle; } }

        public SeriesLineOptionsInfo(SeriesColorInfo lineColor, int lineWidth, int lineStyle)
        {
            Contract.Requires(lineColor != null);
            _lineColor = lineColor; _lineWidth = lineWidth; _lineStyle = lineStyle;
        }

        /// <summary>
        /// With(lineWidth: 2) keeps the color and the style and changes only the width.
        /// </summary>
        public SeriesLineOptionsInfo With(SeriesColorInfo lineColor = null, int? lineWidth = null, int? lineStyle = null)
        {
            return new SeriesLineOptionsInfo(
                lineColor ?? LineColor,
                lineWidth ?? LineWidth,
                lineStyle ?? LineStyle);
        }
    }
}
