/*
 * Control exposing a bindable ViewModel dependency property, default null, which templates can
 * bind to for window state commands.
 */
using System.Windows;
using System.Windows.Controls;

namespace BrataRex
{
    public class WindowStateController : Control
    {
        public WindowStateControllerViewModel ViewModel
        {
            get => (WindowStateControllerViewModel)GetValue(ViewModelProperty);
            set => SetValue(ViewModelProperty, value);
        }

        public static readonly DependencyProperty ViewModelProperty =
            DependencyProperty.Register("ViewModel",
            typeof(WindowStateControllerViewModel),
            typeof(WindowStateController),
            new PropertyMetadata(null));
    }
}
