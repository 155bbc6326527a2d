using System;
using System.Diagnostics;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Markup;

namespace ShortcutManager
{
	/// <summary>
	/// Converts a bool to visibility, and negates it in the process.
	/// 
	/// For example, true is converted to Visibility.Collapsed.
	/// </summary>
	public class NegatingBooleanToVisibilityConverter : IValueConverter
	{
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Null converts to false and so yields Visible; a non-bool string value such as "yes"
			// makes Convert.ToBoolean throw.
			return System.Convert.ToBoolean(value) ? Visibility.Collapsed : Visibility.Visible;
		}
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Hidden and Collapsed both convert back to false.
			return value.Equals(Visibility.Visible);
		}
	}
	/// <summary>
	/// Extremely useful little debug converter.
	/// Add "{converters:Debug}" as a XAML property to enable debugging a binding.
	/// All calls to traverse this converter will break into the debugger.
	/// </summary>
	public class DebugConverter : IValueConverter
	{
		/// <summary>
		/// Shared single instance; the private constructor forces use through this field or the
		/// markup extension.
		/// </summary>
		public static DebugConverter Instance = new DebugConverter();

		private DebugConverter()
		{
		}

		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			// Breaks only when a debugger is attached; otherwise the value passes through
			// unchanged.
			Debugger.Break();
			return value;
		}
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			Debugger.Break();
			return value;
		}
	}
	/// <summary>
	/// Enables declaring the DebugConverter with a debug statement, "{converters:Debug}".
	/// </summary>
	public class DebugExtension : MarkupExtension
	{
		/// <summary>
		/// Always hands back the shared DebugConverter rather than a new object.
		/// </summary>
		public override object ProvideValue(IServiceProvider serviceProvider)
		{
			return DebugConverter.Instance;
		}
	}
}
