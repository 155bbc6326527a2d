/*
 * Marks every MouseDown on the attached element as handled, so ordinary handlers further along the
 * route don't run.
 */
using System.Windows;
using System.Windows.Input;
using System.Windows.Interactivity;

namespace BelreVo.Platform.Presentation.Behaviors
{
    public class HandleMouseDownEventBehavior : Behavior<UIElement>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.MouseDown += AssociatedObject_MouseDown;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            // Unsubscribing stops a detached element from swallowing mouse-down events.
            AssociatedObject.MouseDown -= AssociatedObject_MouseDown;
        }

        void AssociatedObject_MouseDown(object sender, MouseButtonEventArgs e)
        {
            e.Handled = true;
        }
    }
}
