using System.Windows;
using System.Windows.Interactivity;

namespace BelreVo.Platform.Presentation.Behaviors
{
    /// <summary>
    /// Replaces empty bring-into-view requests with one for the element's left edge, so scrolling
    /// shows its start rather than the default region.
    /// </summary>
    public class BringLeftEdgeIntoViewBehavior : Behavior<FrameworkElement>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            this.AssociatedObject.RequestBringIntoView += this.OnRequestBringIntoView;
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            this.AssociatedObject.RequestBringIntoView -= this.OnRequestBringIntoView;
        }

        private void OnRequestBringIntoView( object sender, RequestBringIntoViewEventArgs e )
        {
            // Only force the left edge into view when the target of the request is a framework element.
            var scrollViewer = e.TargetObject as FrameworkElement;
            if( scrollViewer != null )
            {
                // Only intervene on reasonable, empty standard rect requests
                if (e.TargetRect.IsEmpty)
                {
                    // Marking the request handled stops the original request from bubbling up; the
                    // new request below starts its own.
                    e.Handled = true;
                    // We want the entire text box (along its height) to be on the left
                    var leftEdgeBoundingRect = new Rect(new Point(x: 0, y: 0), new Size(width: 0, height: scrollViewer.ActualHeight));
                    // Zero width at x 0 asks only for the left edge, at the element's full height.
                    scrollViewer.BringIntoView(leftEdgeBoundingRect);
                }
            }
        }
    }
}
