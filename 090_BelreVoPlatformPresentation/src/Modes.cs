using System.Windows;
using System.Windows.Media;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// The direction an arrow points to.
    /// </summary>
    public enum ArrowDirectionMode
    {
        /// <summary>
        /// Values are stable integers and may be stored or mapped; do not renumber.
        /// </summary>
        Top = 0,
        Bottom = 1,
        Left = 2,
        Right = 3
    }

    /// <summary>
    /// Whether a dialog is passive or active.
    /// </summary>
    public enum DialogMode
    {
        Passive = 0,
        Active = 1
    }

    /// <summary>
    /// The theme used by a dialog.
    /// </summary>
    public enum DialogThemeMode
    {
        /// <summary>
        /// Parallels the Carbon and Quartz entries of ThemeInfo; keep the two in step when adding
        /// themes.
        /// </summary>
        Carbon = 0,
        Quartz = 1
    }

    /// <summary>
    /// How a header lays out its content.
    /// </summary>
    public enum HeaderLayoutMode
    {
        Default = 0,
        Stretch = 1,
        Condensed = 2
    }

    /// <summary>
    /// The validation state of a numeric input box.
    /// </summary>
    public enum NumericInputBoxState
    {
        /// <summary>
        /// Good is zero so a default-initialised state is Good.
        /// </summary>
        Good = 0,
        OutOfRange = 1,
        NotANumber = 2
    }

    /// <summary>
    /// A pair of points with the pen used to draw between them.
    /// </summary>
    internal struct PointsPenPair
    {
        /// <summary>
        /// Public mutable fields; a default instance has zero points and a null pen.
        /// </summary>
        public Point point1;
        public Point point2;
        public Pen pen;
    }

    public delegate void TabMovedEventHandler(object sender, TabMovedEventArgs e);
}
