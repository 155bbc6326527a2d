/*
 * Attached behavior that scrolls its ScrollViewer back to the top each time the viewer becomes
 * visible. It subscribes to IsVisibleChanged on attach and unsubscribes on detach.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interactivity;

namespace BelreVo.Platform.Presentation.Typeahead
{
    public class ScrollToTopOnAppearingBehavior : Behavior<ScrollViewer>
    {
        protected override void OnAttached()
        {
            base.OnAttached();

            AssociatedObject.IsVisibleChanged += AssociatedObject_IsVisibleChanged;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();

            AssociatedObject.IsVisibleChanged -= AssociatedObject_IsVisibleChanged;
        }

        private void AssociatedObject_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Only a change to visible scrolls; hiding leaves the offset alone.
            if ((bool)e.NewValue)
            {
                AssociatedObject.ScrollToTop();
            }
        }
    }
}
