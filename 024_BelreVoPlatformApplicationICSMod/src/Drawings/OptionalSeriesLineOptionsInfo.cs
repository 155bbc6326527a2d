/*
 * Immutable series line options extended with a flag telling whether the line is enabled.
 */
namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class OptionalSeriesLineOptionsInfo : SeriesLineOptionsInfo
    {
        private readonly bool _isLineEnabled;

        public bool IsLineEnabled
        {
            get
            {
                return _isLineEnabled;
            }
        }

        public OptionalSeriesLineOptionsInfo(SeriesColorInfo lineColor, int lineWidth, int lineStyle, bool isLineEnabled)
            : base(lineColor, lineWidth, lineStyle)
        {
            _isLineEnabled = isLineEnabled;
        }

        /// <summary>
        /// Each null argument keeps the current value, so With() with no arguments returns an equal
        /// copy. A null color cannot be set through this method.
        /// </summary>
        public OptionalSeriesLineOptionsInfo With(SeriesColorInfo lineColor = null, int? lineWidth = null,
            int? lineStyle = null, bool? isLineEnabled = null)
        {
            return new OptionalSeriesLineOptionsInfo(lineColor ?? LineColor, lineWidth ?? LineWidth,
                lineStyle ?? LineStyle, isLineEnabled ?? IsLineEnabled);
        }
    }
}
