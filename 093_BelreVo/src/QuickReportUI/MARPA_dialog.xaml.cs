/*
 * Code-behind for the multiple-area report dialog, plus the value converters it uses. When given
 * an option object, the dialog creates its view model as the data context, loads the entries once
 * the window has loaded, and asks the view model to save statuses back when it closes. Per-row
 * edit buttons reach the view model through the button's data context. The converters compare a
 * bound enum value with the binding parameter to produce a font size or a boolean. One helper maps
 * the query mode onto the widget controller mode.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using BelreVo.QRLib.UI;
using BelreVo.QRLib.Report;
using Newtonsoft.Json;
using BelreVo.QRLib.Data;
using BelreVo.TaskPane.Widgets;

using System.Windows.Markup;

namespace QuickReportUI
{
    internal partial class MARPA_dialog : Window
    {
        /// <summary>
        /// With no option object, Initialize returns at once, so this constructor sets up no view
        /// model and no closing handler.
        /// </summary>
        public MARPA_dialog()
        {
            InitializeComponent();
            Initialize(null, null);
        }
        public MARPA_dialog(OptMultipleAreaPA optMultipleAreaPA_, InvokeMode invokeMode)
        {
            InitializeComponent();
            Initialize(optMultipleAreaPA_, invokeMode);
        }

        void Initialize(OptMultipleAreaPA optMultipleAreaPA_, InvokeMode invokeMode)
        {
            if (optMultipleAreaPA_ == null)
                return;
            MARPA_ViewModel vm = new MARPA_ViewModel(optMultipleAreaPA_, invokeMode);
            // Load runs on Loaded, so the visible list is filled after the window has loaded, not
            // during construction.
            this.Loaded += (o, e) => { vm.Load(optMultipleAreaPA_); };
            DataContext = vm;
            Closing += OnClosing;
        }

        /// <summary>
        /// Saving happens here whichever way the window is closed, subject to the view model's
        /// bIsValid flag.
        /// </summary>
        private void OnClosing(object sender, CancelEventArgs e)
        {
            MARPA_ViewModel.OnUniniDlg();
        }

        /// <summary>
        /// Returns null unless the data context is a MARPA_ViewModel.
        /// </summary>
        internal MARPA_ViewModel MARPA_ViewModel
        {
            get { return DataContext as MARPA_ViewModel; }
        }

        /// <summary>
        /// Click handler for a per-row button: the row item comes from the button's data context.
        /// Senders that are not buttons, and buttons without a row item, are ignored.
        /// </summary>
        public void EditXReport(object sender, RoutedEventArgs routedEventArgs)
        {
            if (!(sender is Button)) return;
            Button button = sender as Button;
            MARPA_ViewModel.XReportPA reportPA = button.DataContext as MARPA_ViewModel.XReportPA;
            if (reportPA != null)
            {
                MARPA_ViewModel.EditXReport(this, reportPA);
            }
        }
    }

    [ValueConversion(typeof(eXReportStatus), typeof(double))]
    internal class XRStatusToFontSizeConverter : IValueConverter
    {
        /// <summary>
        /// Font size returned when the bound status matches the parameter.
        /// </summary>
        public double DefaultSize
        {
            get;
            set;
        }

        /// <summary>
        /// Returns DefaultSize when the bound status equals the status given as the parameter,
        /// otherwise 0.1. Both sides go through nullable casts, so a value and a parameter that are
        /// both not eXReportStatus compare equal as null and also give DefaultSize.
        /// </summary>
        public object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            eXReportStatus? eStatus = value as eXReportStatus?;
            eXReportStatus? eFindStatus = parameter as eXReportStatus?;
            return eStatus == eFindStatus ? DefaultSize : 0.1;
        }

        public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    [ValueConversion(typeof(eChartMode), typeof(Boolean))]
    internal class ChartModeToBoolConverter : IValueConverter
    {
        public Boolean Inverse
        {
            get;
            set;
        }

        /// <summary>
        /// True when the bound mode equals the parameter mode; Inverse flips the result.
        /// </summary>
        public object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            eChartMode? eIChartMode = value as eChartMode?;
            eChartMode? eFindIChartMode = parameter as eChartMode?;
            bool eEqual = eIChartMode == eFindIChartMode;
            return Inverse ? !eEqual : eEqual;
        }

        /// <summary>
        /// Writes the parameter mode back only when the incoming value means selected, which is
        /// true normally and false with Inverse. Any other value returns Binding.DoNothing and
        /// leaves the source unchanged.
        /// </summary>
        public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (!(value is bool) || (bool)value == Inverse) return Binding.DoNothing;
            return parameter as eChartMode?;
        }
    }

    [ValueConversion(typeof(int), typeof(bool))]
    public class XRptModeToBooleanConverter : IValueConverter
    {
        public object Convert(object value, Type targetType,
            object parameter, System.Globalization.CultureInfo culture)
        {
            // Casts straight to int, so the value must be a boxed int; -1 gives false and 0 gives
            // true.
            return (int)value >= 0;
        }

        public object ConvertBack(object value, Type targetType,
            object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    internal class FQLModeTools
    {
        public static WidgetController.Mode FQLModeToWidgetMode(eFQLMode e)
        {
            switch (e)
            {
                case eFQLMode.eScreening:
                    return WidgetController.Mode.Screening;
                // eFql, eEqualFDS and any unlisted value all map to Fql; only eScreening maps to
                // Screening.
                default:
                    return WidgetController.Mode.Fql;
            }
        }
    }

    [ValueConversion(typeof(eFQLMode), typeof(Boolean))]
    internal class FQLModeToBoolConverter : IValueConverter
    {
        /// <summary>
        /// True when the bound mode equals the parameter mode.
        /// </summary>
        public object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            eFQLMode? eIFQLMode = value as eFQLMode?;
            eFQLMode? eFindIFQLMode = parameter as eFQLMode?;
            return eIFQLMode == eFindIFQLMode;
        }

        public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Only a true value writes the parameter mode back; false or a non-bool leaves the
            // source as it is.
            if (!(value is bool) || !(bool)value) return Binding.DoNothing;
            return parameter as eFQLMode?;
        }
    }
}
