/*
 * Closes the generic PelvaRio converters over Visibility and bool as concrete types that XAML
 * resources can instantiate.
 */
using System.Windows;
using System.Windows.Controls;
using PelvaRio;

namespace TelneTec
{
    public class BoolToVisibilityConverter : BoolToValueConverter<Visibility> { }

    public class LengthToVisibilityConverter : LengthToValueConverter<Visibility> { }
    public class LengthToBoolConverter : LengthToValueConverter<bool> { }
}
