/*
 * Contract for a control that can toggle window drag-moving and exposes its preview mouse events.
 */
using System;
using System.Windows.Input;

namespace BrataRex
{
    public interface IWindowDragMovingControl
    {
        Boolean IsDragMovingEnabled { get; set; }

        event MouseEventHandler PreviewMouseMove;

        event MouseButtonEventHandler PreviewMouseUp;

        event MouseButtonEventHandler PreviewMouseDown;
    }
}
