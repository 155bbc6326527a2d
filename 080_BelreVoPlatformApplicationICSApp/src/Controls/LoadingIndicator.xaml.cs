/*
 * A user control exposing one setting, IndicatorType, stored as a WPF dependency property so it
 * can be set, bound or styled from XAML.
 */
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// A UI widget for indicating that something is loading.
    /// </summary>
    public partial class LoadingIndicator : UserControl
    {
        public LoadingIndicator()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Reads Full until something sets it, because the registration's metadata makes
        /// LoadingIndicatorType.Full the default; clearing a local value returns it to Full.
        /// </summary>
        public LoadingIndicatorType IndicatorType
        {
            get { return (LoadingIndicatorType)GetValue(IndicatorTypeProperty); }
            set { SetValue(IndicatorTypeProperty, value); }
        }

        // dependency property registration

        public static readonly DependencyProperty IndicatorTypeProperty =
            DependencyProperty.Register("IndicatorType", typeof(LoadingIndicatorType), typeof(LoadingIndicator), new FrameworkPropertyMetadata(LoadingIndicatorType.Full));
    }
}
