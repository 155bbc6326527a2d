/*
 * Hides a bound element while its value is null and shows it for any other value, including false
 * or an empty string.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.Utilities.Atlas
{
	public class NullToVisibilityConverter : IValueConverter
	{
		#region IValueConverter Members

		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return (value == null) ? Visibility.Collapsed : Visibility.Visible;
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotImplementedException();
		}
		#endregion
	}
}
