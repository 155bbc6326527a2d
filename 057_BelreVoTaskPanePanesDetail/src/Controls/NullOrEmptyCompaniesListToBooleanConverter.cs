namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  #region namespaces

  using System;
  using System.Collections.Generic;
  using System.Globalization;
  using System.Windows;
  using BelreVo.TaskPane.Lib;
  using BelreVo.TaskPane.Panes.Detail.ViewModels;

  #endregion

  /// <summary>
  /// Represents a derived <see cref="IValueConverter"/> class.  Determines if a null or empty list of companies was passed.
  /// </summary>
  public class NullOrEmptyCompaniesListToBooleanConverter : SafeValueConverter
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
    /// A converted value.
    /// </returns>
    public override object ConvertImplementation(object value, Type targetType, object parameter, CultureInfo culture)
    {
      // Returns a Visibility, not a bool. Only a List<ChartCompanyInfoViewModel> is recognised.
      // Null, any other collection type or an empty list collapses.
      if (!(value is List<ChartCompanyInfoViewModel> companies) || companies.Count == 0)
      {
        return Visibility.Collapsed;
      }

      // Visible for a list with at least one company.
      return Visibility.Visible;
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
    public override object ConvertBackImplementation(object value, Type targetType, object parameter, CultureInfo culture)
    {
      // One-way only. Converting back throws.
      throw new NotSupportedException();
    }
    #endregion
  }
}
