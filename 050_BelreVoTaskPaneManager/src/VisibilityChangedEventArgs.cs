/*
 * Carries the new visibility state, true or false, to event handlers.
 */
using System;

namespace BelreVo.TaskPane.Manager;

public class VisibilityChangedEventArgs : EventArgs
{
    public bool Visible { get; set; }

    public VisibilityChangedEventArgs(bool visible)
    {
        Visible = visible;
    }
}
