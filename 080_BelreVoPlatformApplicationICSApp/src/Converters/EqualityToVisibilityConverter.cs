namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System.Windows;

    /// <summary>
    ///     Provides a convenience class for converting equality into a <see cref="Visibility"/>.
    /// </summary>
    public class EqualityToVisibilityConverter : EqualityConverter
    {
        /// <summary>
        ///     Initializes a new instance of the <see cref="EqualityToVisibilityConverter"/> class.
        /// </summary>
        public EqualityToVisibilityConverter()
        {
            // Shows the element only when the bound value equals the converter parameter; the
            // parameter is compared with object.Equals, so a string parameter never equals an enum
            // value.
            EqualResult = Visibility.Visible;
            NotEqualResult = Visibility.Collapsed;
        }
    }
}
