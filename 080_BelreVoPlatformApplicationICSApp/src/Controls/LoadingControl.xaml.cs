/*
 * A user control carrying one string, Message, held in a WPF dependency property so XAML can set,
 * bind or style it.
 */
using System.Windows;
using System.Windows.Controls;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Markup;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// Interaction logic for LoadingControl.xaml
    /// </summary>
    [ContentProperty("Message")]
    public partial class LoadingControl : UserControl
    {
        /// <summary>
        /// Marked as the content property, so text placed between the control's XAML tags is
        /// assigned here; if nothing sets it, it reads null.
        /// </summary>
        public string Message
        {
            get { return (string)GetValue(MessageProperty); }
            set { SetValue(MessageProperty, value); }
        }

        public LoadingControl()
        {
            this.InitializeComponent();
        }

        // dependency property registration

        public static readonly System.Windows.DependencyProperty MessageProperty =
            System.Windows.DependencyProperty.Register("Message", typeof(string), typeof(LoadingControl));
    }
}
