namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System.Windows;

    /// <summary>
    ///     Provides a convenience class for converting equality into an inverse <see cref="Visibility"/>.
    /// </summary>
    public class InverseEqualityToVisibilityConverter : EqualityConverter
    {
        /// <summary>
        ///     Initializes a new instance of the <see cref="InverseEqualityToVisibilityConverter"/> class.
        /// </summary>
        public InverseEqualityToVisibilityConverter()
        {
            // This mirrors EqualityToVisibilityConverter: a match collapses the element, and any
            // mismatch, null included, shows it.
            EqualResult = Visibility.Collapsed;
            NotEqualResult = Visibility.Visible;
        }
    }
}
