/*
 * Selects all of a TextBox's text whenever it gains keyboard focus; it subscribes on attach and
 * unsubscribes on detach.
 */
using System.Windows.Interactivity;
using System.Windows.Controls;
using System.Windows;

namespace BelreVo.Platform.Presentation
{
    public class SelectAllTextOnGotKeyboardFocusBehavior : Behavior<TextBox>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.GotKeyboardFocus += OnGotKeyboardFocus;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            AssociatedObject.GotKeyboardFocus -= OnGotKeyboardFocus;
        }

        private void OnGotKeyboardFocus(object sender, RoutedEventArgs e)
        {
            AssociatedObject.SelectAll();
            // Marking the bubbling event handled stops ancestor handlers from seeing it unless
            // they are registered for handled events.
            e.Handled = true;
        }
    }
}
