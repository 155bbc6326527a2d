/*
 * Backs a wizard button bar whose multiple-area button (IDM_MULTIPLEAREA), Next option and finish
 * button (IDM_END) are driven by bindable properties. One string property, MARorNext, is parsed
 * into the visibility and enabled state of the multiple-area and Next options. Some of that state
 * is held in plain properties that raise PropertyChanged and some in dependency properties;
 * bindings can use either kind. The tooltip properties push their text straight onto the named
 * buttons and fall back to the built-in texts when set to null. HelpLinkToBoolConverter turns a
 * string into a flag for one-way bindings.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace BelreVo.QRLib.UI.Controls
{
    internal partial class WizardBar : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Built-in tooltip texts, applied in the constructor and whenever the matching tooltip
        /// property is set to null.
        /// </summary>
        private static string marDefaultToolTip = "Click Multiple to export the report to Multiple Area Editor\nand generate one or several reports in a blank worksheet";
        private static string finishDefaultToolTip = "Click Finish to generate the report";

        public WizardBar()
        {
            InitializeComponent();
            // Applied here because the tooltip properties default to "", and their change
            // callbacks do not run for the default value.
            IDM_MULTIPLEAREA.ToolTip = marDefaultToolTip;
            IDM_END.ToolTip = finishDefaultToolTip;
        }

        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// default(Visibility) is Visible, so the multiple-area option starts shown while Next
        /// starts collapsed but enabled.
        /// </summary>
        private Visibility _marVisibility;
        private Visibility _nextVisibility = Visibility.Collapsed;
        private bool _nextIsEnabled = true;

        /// <summary>
        /// This and the next two properties are plain fields that announce changes through
        /// INotifyPropertyChanged, not dependency properties.
        /// </summary>
        public Visibility marVisibility
        {
            get { return _marVisibility; }
            set
            {
                _marVisibility = value;
                NotifyPropertyChanged("marVisibility");
            }
        }

        public Visibility nextVisibility
        {
            get { return _nextVisibility; }
            set
            {
                _nextVisibility = value;
                NotifyPropertyChanged("nextVisibility");
            }
        }

        public bool nextIsEnabled
        {
            get { return _nextIsEnabled; }
            set
            {
                _nextIsEnabled = value;
                NotifyPropertyChanged("nextIsEnabled");
            }
        }

        public Visibility prevVisibility
        {
            get { return (Visibility)GetValue(prevVisibilityProperty); }
            set { SetValue(prevVisibilityProperty, value); }
        }

        public static readonly DependencyProperty prevVisibilityProperty =
            DependencyProperty.Register("prevVisibility", typeof(Visibility), typeof(WizardBar),
                new FrameworkPropertyMetadata(Visibility.Visible));

        public string MARorNext
        {
            get { return (string)GetValue(MARorNextProperty); }
            set { SetValue(MARorNextProperty, value); }
        }

        public static readonly DependencyProperty MARorNextProperty =
            DependencyProperty.Register("MARorNext", typeof(string), typeof(WizardBar),
                new FrameworkPropertyMetadata("", new PropertyChangedCallback(MARorNextPropertyChanged)));

        static void MARorNextPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            // Expected form is "<mode>" or "<mode>/Disabled". "" or "MAR" shows an enabled
            // multiple-area option and collapses Next. "MAR/Disabled" shows it disabled.
            // "Next/Disabled" shows Next disabled and collapses the multiple-area option.
            // "Collapsed" hides and disables both. Any other first part changes nothing, and a
            // second part other than "Disabled", such as "Next/On", counts as enabled. Each branch
            // sets only the members it lists, so switching to Next leaves marIsEnabled as it was.
            string[] arr = ((string)e.NewValue).Split('/');
            if (arr[0] == "" || arr[0] == "MAR")
            {
                (obj as WizardBar).marVisibility = Visibility.Visible;
                (obj as WizardBar).marIsEnabled = arr.Length == 1 || arr[1] != "Disabled";
                (obj as WizardBar).nextVisibility = Visibility.Collapsed;
            }
            else if (arr[0] == "Next")
            {
                (obj as WizardBar).marVisibility = Visibility.Collapsed;
                (obj as WizardBar).nextVisibility = Visibility.Visible;
                (obj as WizardBar).nextIsEnabled = arr.Length == 1 || arr[1] != "Disabled";
            }
            else if (arr[0] == "Collapsed")
            {
                (obj as WizardBar).marVisibility = Visibility.Collapsed;
                (obj as WizardBar).marIsEnabled = false;
                (obj as WizardBar).nextVisibility = Visibility.Collapsed;
                (obj as WizardBar).nextIsEnabled = false;
            }
        }

        public bool marIsEnabled
        {
            get { return (bool)GetValue(MARIsEnabledProperty); }
            set { SetValue(MARIsEnabledProperty, value); }
        }

        public static readonly DependencyProperty MARIsEnabledProperty =
            DependencyProperty.Register("marIsEnabled", typeof(bool), typeof(WizardBar),
                new FrameworkPropertyMetadata(true));

        public bool finishIsEnabled
        {
            get { return (bool)GetValue(FinishIsEnabledProperty); }
            set { SetValue(FinishIsEnabledProperty, value); }
        }

        public static readonly DependencyProperty FinishIsEnabledProperty =
            DependencyProperty.Register("finishIsEnabled", typeof(bool), typeof(WizardBar),
                new FrameworkPropertyMetadata(true));

        public string marToolTip
        {
            get { return (string)GetValue(MARTooltipProperty); }
            set { SetValue(MARTooltipProperty, value); }
        }

        public static readonly DependencyProperty MARTooltipProperty =
            DependencyProperty.Register("marToolTip", typeof(string), typeof(WizardBar),
                new FrameworkPropertyMetadata("", new PropertyChangedCallback(MARTooltipPropertyChanged)));

        static void MARTooltipPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            string tooltip = (string)e.NewValue;
            // Only null falls back to the built-in text; an empty string is applied as is, so
            // setting "" after another value leaves the button with an empty tooltip.
            if (tooltip == null)
                tooltip = marDefaultToolTip;

            (obj as WizardBar).IDM_MULTIPLEAREA.ToolTip = tooltip;
        }


        public string finishToolTip
        {
            get { return (string)GetValue(FinishToolTipProperty); }
            set { SetValue(FinishToolTipProperty, value); }
        }

        public static readonly DependencyProperty FinishToolTipProperty =
            DependencyProperty.Register("finishToolTip", typeof(string), typeof(WizardBar),
                new FrameworkPropertyMetadata("", new PropertyChangedCallback(FinishTooltipPropertyChanged)));

        static void FinishTooltipPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            string tooltip = (string)e.NewValue;
            // Same rule as the multiple-area tooltip, here for the finish button.
            if (tooltip == null)
                tooltip = finishDefaultToolTip;

            (obj as WizardBar).IDM_END.ToolTip = tooltip;
        }

        public bool ToolTipShowOnDisabled
        {
            get { return (bool)GetValue(ToolTipShowOnDisabledProperty); }
            set { SetValue(ToolTipShowOnDisabledProperty, value); }
        }

        /// <summary>
        /// Defaults to false; this class only stores the value and does not read it.
        /// </summary>
        public static readonly DependencyProperty ToolTipShowOnDisabledProperty =
            DependencyProperty.Register("ToolTipShowOnDisabled", typeof(bool), typeof(WizardBar),
                new FrameworkPropertyMetadata(false));
    }


    /// <summary>
    /// Returns false only for an empty string. A null value, or any non-string value, gives true,
    /// because the cast then yields null and null is not equal to "". ConvertBack throws, so the
    /// converter suits one-way bindings only.
    /// </summary>
    [ValueConversion(typeof(string), typeof(bool))]
    internal class HelpLinkToBoolConverter : IValueConverter
    {
        public object Convert(object value
            , Type targetType
            , object parameter
            , System.Globalization.CultureInfo culture)
        {
            return ((value as string) != "");
        }

        public object ConvertBack(object value
            , Type targetType
            , object parameter
            , System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
