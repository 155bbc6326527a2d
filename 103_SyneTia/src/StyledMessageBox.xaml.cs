/*
 * Message box window whose text and suppress flag are dependency properties, so its XAML can bind
 * to them. The OK and cancel commands both just close it.
 */
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Platform.Dialogs;
using BelreVo.Platform.Presentation;

namespace SyneTia
{
    public partial class StyledMessageBox : ConfirmationDialogWindow
    {
        /// <summary>
        /// Registered without default metadata, so Message is null until set.
        /// </summary>
        public static readonly DependencyProperty MessageProperty =
            DependencyProperty.Register(nameof(Message), typeof(string), typeof(StyledMessageBox));
        public string Message {
            get { return (string)GetValue(MessageProperty); }
            set { SetValue(MessageProperty, value); }
        }

        public static readonly DependencyProperty ShouldSuppressProperty =
            DependencyProperty.Register(nameof(ShouldSuppress), typeof(bool), typeof(StyledMessageBox));
        public bool ShouldSuppress {
            get { return (bool)GetValue(ShouldSuppressProperty); }
            set { SetValue(ShouldSuppressProperty, value); }
        }
        public StyledMessageBox()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Both handlers only close the window and record nothing about which choice was made.
        /// </summary>
        private void OnOkayExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            Close();
        }
        private void OnCancelExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            Close();
        }
    }
}
