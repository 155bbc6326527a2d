using System.Windows;
using System.Windows.Input;
using System.Windows.Interactivity;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Behavior that gives focus to its element whenever the left mouse button goes down on it.
    /// </summary>
    public class FocusOnMouseLeftButtonDownBehavior : Behavior<UIElement>
    {
        protected override void OnAttached()
        {
            base.OnAttached();

            AssociatedObject.MouseLeftButtonDown += OnTargetMouseLeftButtonDown;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();

            // Unhooking here stops the element from focusing itself after the behavior is removed.
            AssociatedObject.MouseLeftButtonDown -= OnTargetMouseLeftButtonDown;
        }

        private void OnTargetMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            AssociatedObject.Focus();
        }
    }
}
