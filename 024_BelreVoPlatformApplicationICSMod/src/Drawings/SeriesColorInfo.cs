using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Represents line color for a series.  Depending on the <see cref="Mode"/> property,
    /// the line color will either come from the <see cref="StylesetSeriesNumber"/> property
    /// or <see cref="ExplicitColor"/>.
    /// </summary>
    public sealed class SeriesColorInfo
    {
        /// <summary>
        /// Immutable; built only through the static factories, so the mode always matches the way
        /// the instance was made.
        /// </summary>
        private readonly SeriesColorMode _mode;
        private readonly int _stylesetSeriesNumber;
        private readonly Color _explicitColor;

        /// <summary>
        /// The class ID.
        /// </summary>
        public const string Id = "SeriesColorInfo";

        /// <summary>
        /// Returns the mode, which depends on whether an explicit color was selected or
        /// the color follows the style set. The default value is <see cref="SeriesColorMode.StylesetSeriesNumber"/>.
        /// </summary>
        public SeriesColorMode Mode
        {
            get { return _mode; }
        }

        /// <summary>
        /// Returns the series number when <see cref="Mode"/> is <see cref="SeriesColorMode.StylesetSeriesNumber"/>.
        /// If <see cref="Mode"/> is <see cref="SeriesColorMode.Explicit"/>, this value is arbitrary.
        /// The default value is 0.
        /// </summary>
        public int StylesetSeriesNumber
        {
            get { return _stylesetSeriesNumber; }
        }

        /// <summary>
        /// Returns the explicit color.
        /// The default value is <see cref="Colors.White"/>.
        /// </summary>
        public Color ExplicitColor
        {
            get { return _explicitColor; }
        }

        private SeriesColorInfo(SeriesColorMode mode, int stylesetSeriesNumber, Color explicitColor)
        {
            _mode                = mode;
            _stylesetSeriesNumber = stylesetSeriesNumber;
            _explicitColor       = explicitColor;
        }

        /// <summary>
        /// Creates an instance of <see cref="SeriesColorInfo"/> whose color is given explicitly.
        /// </summary>
        /// <param name="color">The explicit color.</param>
        /// <param name="stylesetSeriesNumber">Not required; if not specified, a number won't be saved.</param>
        /// <returns></returns>
        public static SeriesColorInfo CreateFromColor(Color color, int? stylesetSeriesNumber = null)
        {
            // With no number given, 0 is stored; in explicit mode the number is described as
            // arbitrary, so 0 is indistinguishable from a number that was deliberately passed.
            return new SeriesColorInfo(SeriesColorMode.Explicit, stylesetSeriesNumber.GetValueOrDefault(), color);
        }

        /// <summary>
        /// Creates an instance of <see cref="SeriesColorInfo"/> following the style set
        /// strictly by <see cref="SeriesColorMode.StylesetSeriesNumber"/>.
        /// </summary>
        /// <param name="stylesetSeriesNumber"></param>
        /// <returns></returns>
        public static SeriesColorInfo CreateSeriesNumber(int stylesetSeriesNumber)
        {
            // White fills the unused explicit colour, matching the documented default.
            return new SeriesColorInfo(SeriesColorMode.StylesetSeriesNumber, stylesetSeriesNumber, Colors.White);
        }

        /// <summary>
        /// Copies the mode, explicit color and use the given series number.
        /// </summary>
        /// <param name="stylesetSeriesNumber"></param>
        /// <param name="otherColorInfo"></param>
        /// <returns></returns>
        public static SeriesColorInfo CreateSeriesNumber(int stylesetSeriesNumber, SeriesColorInfo otherColorInfo)
        {
            // Only the number changes; an explicit-mode source stays explicit, so the new number
            // may be ignored for colouring. Throws NullReferenceException when otherColorInfo is
            // null.
            return new SeriesColorInfo(otherColorInfo.Mode, stylesetSeriesNumber, otherColorInfo.ExplicitColor);
        }
    }
}
