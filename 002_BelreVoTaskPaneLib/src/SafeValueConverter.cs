/*
 * Wraps WPF single- and multi-value binding converters so that an exception from a subclass's
 * conversion is logged through TPLogger and becomes a null result instead of reaching the binding
 * engine. Subclasses supply ConvertImplementation and ConvertBackImplementation, and the public
 * Convert and ConvertBack methods only forward to them inside a try/catch. The three small
 * converters at the end map strings, bools and nulls to Visibility or to keyboard tab-navigation
 * modes and refuse back-conversion.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Globalization;
using System.Windows.Input;

namespace BelreVo.TaskPane.Lib
{
	public abstract class SafeValueConverter : IValueConverter
	{
		public abstract object ConvertImplementation(object value, Type targetType, object parameter, CultureInfo culture);

		public abstract object ConvertBackImplementation(object value, Type targetType, object parameter, CultureInfo culture);

		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			try
			{
				return ConvertImplementation(value, targetType, parameter, culture);
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
				// On any exception the binding receives null instead of the exception, so the
				// failure shows only in the log.
				return null;
			}
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			try
			{
				return ConvertBackImplementation(value, targetType, parameter, culture);
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
				return null;
			}
		}
	}

	public abstract class SafeMultiValueConverter : IMultiValueConverter
	{
		public abstract object ConvertImplementation(object[] values, Type targetType, object parameter, CultureInfo culture);

		public abstract object[] ConvertBackImplementation(object value, Type[] targetTypes, object parameter, CultureInfo culture);

		public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
		{
			try
			{
				return ConvertImplementation(values, targetType, parameter, culture);
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
				return null;
			}
		}

		public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
		{
			try
			{
				return ConvertBackImplementation(value, targetTypes, parameter, culture);
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
				return null;
			}
		}
	}

	public class InvertedStringToVisibilityConverter : SafeValueConverter
	{
		public override object ConvertImplementation(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// A non-string value casts to null, so it counts as empty: null, "" or the number 5
			// give Visible, while "a" gives Collapsed.
			return string.IsNullOrEmpty(value as string) ? Visibility.Visible : Visibility.Collapsed;
		}

		public override object ConvertBackImplementation(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// This exception never reaches the binding, because ConvertBack catches it, logs it
			// and returns null.
			throw new NotSupportedException();
		}
	}

	public class BooleanToTabNavigationConverter : SafeValueConverter
	{
		public override object ConvertImplementation(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Only a boxed false turns tab navigation off (None); true and any non-bool value,
			// null included, give Continue.
			return value is bool
					   ? ((bool) value ? KeyboardNavigationMode.Continue : KeyboardNavigationMode.None)
					   : KeyboardNavigationMode.Continue;
		}

		public override object ConvertBackImplementation(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotSupportedException();
		}
	}

	public class NullToTabNavigationConverter : SafeValueConverter
	{
		public override object ConvertImplementation(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Any non-null value keeps tab navigation on, even false or an empty string.
			return value == null ? KeyboardNavigationMode.None : KeyboardNavigationMode.Continue;
		}

		public override object ConvertBackImplementation(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotSupportedException();
		}
	}
}
