/*
 * A thumb that turns each drag step into a bubbling routed event carrying only the horizontal
 * change, so ancestors can resize something by handling ResizeHorizontalDrag. The args class
 * carries that one number.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class ResizingThumb : Thumb
    {
        public event ResizeHorizontalDragEventHandler ResizeHorizontalDrag
        {
            add { AddHandler(ResizeHorizontalDragEvent, value); }
            remove { RemoveHandler(ResizeHorizontalDragEvent, value); }
        }

        /// <summary>
        /// Bubbles from the thumb up through its ancestors, so any container above it can handle
        /// the drag without a direct reference to the thumb.
        /// </summary>
        public static readonly RoutedEvent ResizeHorizontalDragEvent = EventManager.RegisterRoutedEvent(
            "ResizeHorizontalDrag", RoutingStrategy.Bubble, typeof(ResizeHorizontalDragEventHandler), typeof(ResizingThumb));

        protected virtual void OnResizeHorizontalDrag(double delta)
        {
            RaiseEvent(new ResizeHorizontalDragEventArgs(delta, ResizeHorizontalDragEvent, this));
        }

        public ResizingThumb()
        {
            // Subscribing in the constructor makes every instance report drags with no further
            // setup; the vertical part of each drag step is dropped.
            DragDelta += OnDragDelta;
        }

        private void OnDragDelta(object sender, DragDeltaEventArgs e)
        {
            OnResizeHorizontalDrag(e.HorizontalChange);
        }
    }

    public class ResizeHorizontalDragEventArgs : RoutedEventArgs
    {
        /// <summary>
        /// Holds the thumb's HorizontalChange as it stands. A drag of 5 units to the left gives -5,
        /// and one of 5 units to the right gives 5.
        /// </summary>
        public readonly double DeltaY;

        public ResizeHorizontalDragEventArgs(double delta, RoutedEvent routedEvent, object sender) : base(routedEvent,
            sender)
        {
            DeltaY = delta;
        }
    }
}
