namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  #region namespaces

  using System;
  using System.Globalization;
  using System.Windows;
  using BelreVo.TaskPane.Lib;

  #endregion

  /// <summary>
  /// Represents a derived <see cref="IValueConverter"/> class.  Makes sure the template version passed
  /// in as a paramter equals the value.
  /// </summary>
  public class TemplateVersionToBooleanConverter : SafeValueConverter
  {
    #region public methods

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
    public override object? ConvertImplementation(object value, Type targetType, object parameter, CultureInfo culture)
    {
      // See if the value equals the parameter.
      if (value is int && parameter != null && (int)value == System.Convert.ToInt32(parameter))
      {
        // Only a boxed int can match, so a long or string value returns false even when
        // numerically equal. The parameter may be a string, since "3" converts to match 3. A
        // non-numeric string parameter makes Convert.ToInt32 throw.
        return true;
      }

      // A null parameter or a non-int value also ends here.
      return false;
    }

    /// <summary>
    /// Converts a value.
    /// </summary>
    /// <param name="value">The value that is produced by the binding target.</param>
    /// <param name="targetType">The type to convert to.</param>
    /// <param name="parameter">The converter parameter to use.</param>
    /// <param name="culture">The culture to use in the converter.</param>
    /// <returns>
    /// A converted value.  If the method returns null, the valid null value is used.
    /// </returns>
    /// <exception cref="NotSupportedException">
    /// Not currently supported.
    /// </exception>
    public override object? ConvertBackImplementation(object value, Type targetType, object parameter, CultureInfo culture)
    {
      // One-way only. A binding that writes back through this converter gets an exception.
      throw new NotSupportedException();
    }
    #endregion
  }
}
