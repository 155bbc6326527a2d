/*
 * Immutable set of line options for a series drawn in two colors, one for up and one for down,
 * plus a shared width and style. Values are fixed at construction; With builds a new instance, and
 * the attribute map reads and rebuilds options this way.
 */
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class ChangeOverRangeSeriesLineOptionsInfo
    {
        public SeriesColorInfo LineUpColor
        {
            get { return _lineUpColor; }
        }

        public SeriesColorInfo LineDownColor
        {
            get { return _lineDownColor; }
        }

        public int LineWidth
        {
            get { return _lineWidth; }
        }

        public int LineStyle
        {
            get { return _lineStyle; }
        }

        public ChangeOverRangeSeriesLineOptionsInfo(SeriesColorInfo lineUpColor, SeriesColorInfo lineDownColor, int lineWidth, int lineStyle)
        {
            Contract.Requires(lineUpColor != null);
            Contract.Requires(lineDownColor != null);

            _lineUpColor = lineUpColor;
            _lineDownColor = lineDownColor;
            _lineWidth = lineWidth;
            _lineStyle = lineStyle;
        }

        /// <summary>
        /// Null arguments keep the current value, so With cannot clear a field; e.g.
        /// With(lineWidth: 3) copies both colors and the style and sets the width to 3.
        /// </summary>
        public ChangeOverRangeSeriesLineOptionsInfo With(SeriesColorInfo lineUpColor = null, SeriesColorInfo lineDownColor = null, int? lineWidth = null, int? lineStyle = null)
        {
            return new ChangeOverRangeSeriesLineOptionsInfo(
                lineUpColor ?? LineUpColor,
                lineDownColor ?? LineDownColor,
                lineWidth ?? LineWidth,
                lineStyle ?? LineStyle);
        }

        private readonly SeriesColorInfo _lineUpColor;
        private readonly SeriesColorInfo _lineDownColor;
        private readonly int _lineWidth;
        private readonly int _lineStyle;
    }
}
