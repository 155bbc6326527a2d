/*
 * Maps the view model's edit mode to a localized label and back: Add gives the Add resource
 * string, and every other mode gives the Modify string.
 */
using System;
using System.Globalization;
using System.Windows.Data;

using BelreVo.COIWidgets.CoiHook.Properties;

namespace BelreVo.COIWidgets.CoiHook.ReferenceManagerDialog
{
    [ValueConversion(typeof(ReferenceManagerViewModel.EditMode), typeof(string))]
    public class CurrentModeToStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The unboxing cast means a null or non-EditMode value throws here instead of falling
            // back to a label.
            return (ReferenceManagerViewModel.EditMode) value == ReferenceManagerViewModel.EditMode.Add 
                ? Resources.ReferenceManagerDialog_Add 
                : Resources.ReferenceManagerDialog_Modify;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Only text equal to the Add resource string maps back to Add; any other text, null
            // included, becomes Modify.
            return string.Equals((string) value, Resources.ReferenceManagerDialog_Add)
                ? ReferenceManagerViewModel.EditMode.Add
                : ReferenceManagerViewModel.EditMode.Modify;
        }
    }
}
