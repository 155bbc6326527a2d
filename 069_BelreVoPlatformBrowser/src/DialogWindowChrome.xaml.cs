/*
 * Event handlers for a dialog window template: dragging the title bar moves the window, and
 * releasing the close button closes it.
 */
using System.Windows;
using System.Windows.Input;

namespace BelreVo.Platform.Browser
{
    public partial class DialogWindowChrome : ResourceDictionary
    {
        public DialogWindowChrome()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The sender's TemplatedParent is cast to Window, so these handlers work only on elements
        /// inside a Window's control template. DragMove is called on the button-down event because
        /// WPF requires the left button to be pressed while it runs.
        /// </summary>
        private void titleBar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            ((Window)((FrameworkElement)sender).TemplatedParent).DragMove();
        }

        private void closeButton_MouseLeftButtonUp(object sender, RoutedEventArgs e)
        {
            ((Window)((FrameworkElement)sender).TemplatedParent).Close();
        }
    }
}
