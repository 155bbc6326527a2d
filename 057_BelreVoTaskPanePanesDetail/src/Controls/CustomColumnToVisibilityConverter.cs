namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  using System;
  using System.Globalization;
  using System.Text.RegularExpressions;
  using System.Windows;
  using BelreVo.TaskPane.Lib;

  /// <summary>
  /// Shows an element only for column names of the form CUSTOM X(n) or CUSTOM Y(n).
  /// </summary>
  public class CustomColumnToVisibilityConverter : SafeValueConverter
  {
    /// <summary>
    /// Converts a value.
    /// </summary>
    /// <param name="value">The value produced by the binding source.</param>
    /// <param name="targetType">The type of the binding target property.</param>
    /// <param name="parameter">The converter parameter to use.</param>
    /// <param name="culture">The culture to use in the converter.</param>
    /// <returns>
    /// A converted value.  If the method returns null, the valid null value is used.
    /// </returns>
    public override object ConvertImplementation(object value, Type targetType, object parameter, CultureInfo culture)
    {
      if (!(value is string column) || string.IsNullOrEmpty(column))
      {
        return Visibility.Collapsed;
      }

      // The pattern is case-sensitive and needs at least one digit. For example, "CUSTOM X(12)" is
      // visible, while "MY CUSTOM Y(3)" and "custom x(1)" are collapsed.
      var customColumnPattern = new Regex("CUSTOM [XY]\\([0-9]+\\)");
      var match = customColumnPattern.Match(column);
      // Match returns an unsuccessful match rather than null. The equality with the whole string
      // acts as the anchor, so trailing or leading text collapses.
      if (match != null && match.Success && match.Value == column)
      {
        return Visibility.Visible;
      }

      return Visibility.Collapsed;
    }

    /// <summary>
    /// Converts a value.
    /// </summary>
    /// <param name="value">The value that is produced by the binding target.</param>
    /// <param name="targetType">The type to convert to.</param>
    /// <param name="parameter">The converter parameter to use.</param>
    /// <param name="culture">The culture to use in the converter.</param>
    /// <returns>
    /// A converted value. If the method returns null, the valid null value is used.
    /// </returns>
    /// <exception cref="NotSupportedException">
    /// Not currently supported.
    /// </exception>
    public override object? ConvertBackImplementation(object value, Type targetType, object? parameter, CultureInfo? culture)
    {
      // One-way only. Converting back throws.
      throw new NotSupportedException();
    }
  }
}
