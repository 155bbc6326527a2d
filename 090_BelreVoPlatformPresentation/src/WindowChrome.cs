/*
 * Attached bool property for windows: while it is true, each ContentRendered event of the window
 * calls InvalidateArrange, which queues a new arrange pass. Setting it on anything other than a
 * Window throws InvalidOperationException from the change callback.
 */
using System;
using System.Windows;

namespace BelreVo.Platform.Presentation
{
    public static class WindowChrome
    {
        public static readonly DependencyProperty UseWindowStyleHackProperty =
            DependencyProperty.RegisterAttached("UseWindowStyleHack",
                typeof(bool), typeof(WindowChrome), new FrameworkPropertyMetadata(false, new PropertyChangedCallback(OnUseWindowStyleHackChanged)));
        public static bool GetUseWindowStyleHack(DependencyObject d)
        {
            return (bool)d.GetValue(UseWindowStyleHackProperty);
        }
        public static void SetUseWindowStyleHack(DependencyObject d, bool value)
        {
            d.SetValue(UseWindowStyleHackProperty, value);
        }
        private static void OnUseWindowStyleHackChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var oldValue = (bool)e.OldValue;
            var newValue = (bool)d.GetValue(UseWindowStyleHackProperty);
            var win = d as Window;
            if (win == null)
                throw new InvalidOperationException("This attached property can only be used on type Window");

            // The callback runs only when the value actually changes, so true adds the handler
            // once and a later false removes that same handler.
            if (newValue)
                win.ContentRendered += win_ContentRendered;

            else
                win.ContentRendered -= win_ContentRendered;
        }
        static void win_ContentRendered(object sender, EventArgs e)
        {
            (sender as UIElement).InvalidateArrange();
        }
    }
}
