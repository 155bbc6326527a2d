using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.COIWidgets.CoiHook.ReferenceManagerDialog
{
    /// <summary>
    /// Converter that converts from ReferenceValueControlType to visibility. Runs in the direction to use it as a TypeaheadWidget visibility
    /// </summary>
    [ValueConversion(typeof(ReferenceManagerViewModel.ReferenceValueControlType), typeof(Visibility))]
    public class ValueControlTypeaheadVisibilityConverter : IValueConverter
    {
        /// <summary>
        /// Visible only for Typeahead; any other control type collapses the host.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (ReferenceManagerViewModel.ReferenceValueControlType)value == ReferenceManagerViewModel.ReferenceValueControlType.Typeahead ?
                Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Only Visible maps back to Typeahead, and every other visibility maps to Textbox.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (Visibility)value == Visibility.Visible ?
                ReferenceManagerViewModel.ReferenceValueControlType.Typeahead : ReferenceManagerViewModel.ReferenceValueControlType.Textbox;
        }
    }

    /// <summary>
    /// Converter that converts from ReferenceValueControlType to visibility. Runs in the direction to use it as a TextBox visibility
    /// </summary>
    [ValueConversion(typeof(ReferenceManagerViewModel.ReferenceValueControlType), typeof(Visibility))]
    public class ValueControlTextboxVisibilityConverter : IValueConverter
    {
        /// <summary>
        /// The inverse of the typeahead converter, so exactly one value editor is visible at a
        /// time.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (ReferenceManagerViewModel.ReferenceValueControlType)value == ReferenceManagerViewModel.ReferenceValueControlType.Textbox ?
                Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Only Visible maps back to Textbox, and every other visibility maps to Typeahead.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (Visibility)value == Visibility.Visible ?
                ReferenceManagerViewModel.ReferenceValueControlType.Textbox : ReferenceManagerViewModel.ReferenceValueControlType.Typeahead;
        }
    }
}
