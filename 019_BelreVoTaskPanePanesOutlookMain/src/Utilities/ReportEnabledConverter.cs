using System;
using System.Globalization;
using System.Windows.Data;
using BelreVo.TaskPane.Panes.OutlookMain.Models;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    /// <summary>
    /// Implements value conversion for determining whether a report of a given name
    /// is enabled via the combination of the support flags and the selected report
    /// </summary>
    class ReportEnabledConverter : IValueConverter
    {
        /// <summary>
        /// Binding value and report-name parameter. A tab is enabled when the report is supported
        /// or the tab is always selectable. A null flags object disables it.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            ReportsSupportedFlags flags = (ReportsSupportedFlags)value;
            if (flags == null)
                return false;
            string reportName = (string) parameter;

            return (flags.IsSupported(reportName) || flags.IsTabAlwaysSelectable(reportName));
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Conversion works one way only.
            throw new NotSupportedException();
        }
    }
}
